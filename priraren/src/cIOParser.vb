' Polls a device's digital inputs over HTTP on one-shot timers, and starts or stops polling as
' inputs and usage references come and go. MainInputAdd, MainInputRemove, MainAddUsage and
' MainRemoveUsage change the shared counts under checkhandle, then call updaterunstatus to arm or
' disarm both timers. When checktimer fires, timercallback hands the input table to the subclass's
' CheckInput with context -2. The answer returns through executedatacallback, which re-arms
' checktimer and pushes reconnecttimer further out. If no successful answer re-arms polling within
' the reconnect interval, reconnectcallback restarts it.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

Imports System.Security.Cryptography
Imports System.Threading
Imports atscomm
Imports atscommon.cCommon


Public MustInherit Class cIOParser
    Inherits cHTTPParser

    ''' <summary>
    ''' Kept for subclasses, which stamp it on the metadata they report.
    ''' </summary>
    Protected deviceid As Short

    ''' <summary>
    ''' Poll interval in milliseconds for checktimer. The most recent MainInputAdd sets it, even
    ''' when that call adds a duplicate input.
    ''' </summary>
    Protected mainperiod As Integer
    ''' <summary>
    ''' Number of nonzero slots in maininputs. Polling runs while this or maincounter is above zero.
    ''' </summary>
    Protected maininputcount As Integer
    ''' <summary>
    ''' Usage references that keep polling alive even when no input is registered.
    ''' </summary>
    Protected maincounter As Integer
    ''' <summary>
    ''' Records whether the timers are armed, so updaterunstatus changes them only on a transition.
    ''' </summary>
    Protected mainrunning As Boolean
    Protected checktimer As Timer
    Protected reconnecttimer As Timer
    ''' <summary>
    ''' Used as a lock. It is not re-entrant, so code holding it must not call a method that waits
    ''' on it again.
    ''' </summary>
    Protected checkhandle As AutoResetEvent

    Private Const HTTPCACHESIZE As Integer = 1024

    ''' <summary>
    ''' Slot n-1 holds the value n while input n is registered, and 0 otherwise. This limits inputs
    ''' to 1 through 8.
    ''' </summary>
    Private maininputs() As Integer

    Public MustOverride Sub CheckInput(clientcontext As Short, inputs() As Integer)
    Public MustOverride Sub ActivateOutput(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
    Public MustOverride Sub DeactivateOutput(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
    Protected MustOverride Function checkinputdatacallback(clientcontext As Short, data() As Byte, datalength As Integer, userdata As Object) As Boolean

    Public Sub New(address As String, username As String, password As String, _
                   timeout As Integer, usessl As Integer, deviceid As Short _
                   )

        MyBase.New(address, username, password, _
                   timeout, HTTPCACHESIZE, False, usessl, False _
                   )

        ' Both timers start disarmed and are only ever armed as one-shots, so each poll must
        ' re-arm the next.
        checktimer = New Timer(AddressOf timercallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        reconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        checkhandle = New AutoResetEvent(True)

        ReDim maininputs(0 To 7)

        Me.deviceid = deviceid
    End Sub

    ''' <summary>
    ''' The input must be 1 to 8. Adding an input that is already present changes only the period,
    ''' so adding 3 twice leaves the count at 1.
    ''' </summary>
    Public Sub MainInputAdd(input As Integer, period As Integer)

        checkhandle.WaitOne()

        mainperiod = period

        If maininputs(input - 1) = input Then
            checkhandle.Set()
            Return
        End If
        maininputs(input - 1) = input
        maininputcount += 1

        updaterunstatus()

        checkhandle.Set()
    End Sub

    Public Sub MainInputRemove(input As Integer)
        Dim n As Integer

        checkhandle.WaitOne()
        ' Input 0 clears every slot. Removing an input that was never added returns early, so the
        ' count cannot go negative.
        If input = 0 Then
            If maininputcount = 0 Then
                checkhandle.Set()
                Return
            End If
            For n = 0 To 7
                maininputs(n) = 0
            Next
            maininputcount = 0
        Else
            If maininputs(input - 1) = 0 Then
                checkhandle.Set()
                Return
            End If
            maininputs(input - 1) = 0
            maininputcount -= 1
        End If
        updaterunstatus()
        checkhandle.Set()
    End Sub

    Public Sub MainAddUsage()
        checkhandle.WaitOne()
        maincounter += 1
        updaterunstatus()
        checkhandle.Set()
    End Sub

    ''' <summary>
    ''' The count is floored at zero, so extra removals are harmless.
    ''' </summary>
    Public Sub MainRemoveUsage()
        checkhandle.WaitOne()
        If maincounter > 0 Then
            maincounter -= 1
        End If
        updaterunstatus()
        checkhandle.Set()
    End Sub

    ''' <summary>
    ''' Runs the subclass hook first, then clears the inputs, which disarms the timers when
    ''' maincounter is 0. After that it disposes both timers.
    ''' </summary>
    Public Shadows Sub Detach()

        ondetach()

        MainInputRemove(0)

        checktimer.Dispose()
        reconnecttimer.Dispose()
    End Sub

    Protected Overridable Sub ondetach()
        Return
    End Sub

    Protected Overrides Sub attachdatacallback(data() As Byte, datasize As Integer)
        Return
    End Sub

    ''' <summary>
    ''' Only check-input answers matter here. A False result from the subclass leaves polling
    ''' un-armed until reconnecttimer fires.
    ''' </summary>
    Protected Overrides Sub executedatacallback(clientcontext As Short, command As String, data() As Byte, datasize As Integer, userdata As Object)
        Dim result As Boolean

        Select Case command
            Case "CMDCHECKINPUT"
                result = checkinputdatacallback(clientcontext, data, datasize, userdata)
                If result = False Then Return
                ' Negative contexts mark timer-driven polls (timercallback passes -2). Checks
                ' started by a client with a context of 0 or more never re-arm polling.
                If clientcontext < 0 Then
                    checkhandle.WaitOne()
                    ' Re-checked under the lock, so polling is not restarted after a concurrent
                    ' removal has stopped it.
                    If maininputcount > 0 Or maincounter > 0 Then
                        checktimer.Change(mainperiod, System.Threading.Timeout.Infinite)
                        reconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)
                    End If
                    checkhandle.Set()
                End If
        End Select
    End Sub

    Private Sub timercallback(state As Object)

        checkhandle.WaitOne()
        ' The lock is held across CheckInput, so the table stays stable for the whole call. This
        ' also means CheckInput must not wait on checkhandle.
        CheckInput(-2, maininputs)
        checkhandle.Set()
    End Sub

    Private Sub reconnectcallback(state As Object)
        checkhandle.WaitOne()
        If maininputcount > 0 Or maincounter > 0 Then
            checktimer.Change(mainperiod, System.Threading.Timeout.Infinite)
            reconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)
        End If
        checkhandle.Set()
    End Sub

    ''' <summary>
    ''' Must be called with checkhandle held. For example, when the count goes from 0 to 1, both
    ''' timers are armed. Later additions leave the timers alone, because mainrunning is already
    ''' True.
    ''' </summary>
    Private Sub updaterunstatus()
        Dim mustrun As Boolean

        mustrun = maininputcount > 0 Or maincounter > 0
        If mustrun = True Then
            If mainrunning = False Then
                checktimer.Change(mainperiod, System.Threading.Timeout.Infinite)
                reconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)
                mainrunning = True
            End If
        Else
            If mainrunning = True Then
                checktimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                reconnecttimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                mainrunning = False
            End If
        End If
    End Sub

End Class
