' Drives one I/O point on an IQeye camera with fixed HTTP GET paths: one reads its state, the
' other sets it to OPEN or CLOSED. Base-class polls reach CheckInput, and the answer comes back
' through checkinputdatacallback, which strips tags and reports a sentence for input 1.
' ActivateOutput and DeactivateOutput send their command at once. For a finite pulse1, they
' schedule the opposite command on the thread pool after pulse1 ms. Per-output session counters
' let a later command cancel the pending reversal of an earlier pulse.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Threading
Imports atscomm
Imports atscommon.cCommon
Imports atstiming


Public Class cIQeyeIOParser
    Inherits cIOParser

    Private Const CMDCHECKINPUT As String = "/get.oid?1.3.15"
    Private Const CMDACTIONOUTPUT As String = "/set.oid?OidTR1.3.5.1="

    ''' <summary>
    ''' Serializes the session counters, the commands and the reversal callbacks.
    ''' </summary>
    Private sessionhandle As AutoResetEvent
    ''' <summary>
    ''' Per-output command counters, indexed by output-1 for outputs 1 to 8. A pending reversal acts
    ''' only if the id it captured still matches its counter.
    ''' </summary>
    Private activatesessions() As Int64
    Private deactivatesessions() As Int64

    Public Sub New(address As String, username As String, password As String, _
                   timeout As Integer, usessl As Integer, deviceid As Short _
                   )

        MyBase.New(address, username, password, _
                   timeout, usessl, deviceid _
                   )

        sessionhandle = New AutoResetEvent(True)
        ReDim activatesessions(0 To 7)
        ReDim deactivatesessions(0 To 7)
    End Sub

    ''' <summary>
    ''' The inputs argument is ignored; every call queries the same path.
    ''' </summary>
    Public Overrides Sub CheckInput(clientcontext As Short, inputs() As Integer)
        Dim path As String

        path = CMDCHECKINPUT
        executeget(clientcontext, path, "CMDCHECKINPUT", True, Nothing, Nothing, "", "")
    End Sub

    Public Overrides Sub ActivateOutput(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
        Dim state As cOutputState

        sessionhandle.WaitOne()
        activateoutputcore(clientcontext, output, pulse1)

        ' Example: activating output 2 with a 500 ms pulse sets the counter to 1. Activating again
        ' at 300 ms sets it to 2. At 500 ms the first reversal sees 1, not 2, and does nothing. At
        ' 800 ms the second reversal deactivates the output.
        activatesessions(output - 1) += 1
        ' The default Integer.MaxValue means no pulse, so the output stays set.
        If pulse1 < Integer.MaxValue Then
            state = New cOutputState
            state.clientcontext = clientcontext
            state.output = output
            state.sessionid = activatesessions(output - 1)
            state.waitevent = New ManualResetEvent(False)
            ' The event is never signaled, so the callback runs once, after pulse1 ms, as a
            ' timeout.
            state.registration = ThreadPool.RegisterWaitForSingleObject(state.waitevent, AddressOf deactivateoutputcallback, state, pulse1, True)
        End If
        sessionhandle.Set()
    End Sub

    Public Overrides Sub DeactivateOutput(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
        Dim state As cOutputState

        sessionhandle.WaitOne()
        deactivateoutputcore(clientcontext, output)

        deactivatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            state = New cOutputState
            state.clientcontext = clientcontext
            state.output = output
            state.sessionid = deactivatesessions(output - 1)
            state.waitevent = New ManualResetEvent(False)
            state.registration = ThreadPool.RegisterWaitForSingleObject(state.waitevent, AddressOf activateoutputcallback, state, pulse1, True)
        End If
        sessionhandle.Set()
    End Sub

    ''' <summary>
    ''' A body containing OPEN yields value 0, and CLOSED yields 1. A body with neither sends no
    ''' sentence but still returns True, so the base class keeps polling.
    ''' </summary>
    Protected Overrides Function checkinputdatacallback(clientcontext As Short, data() As Byte, datasize As Integer, userdata As Object) As Boolean
        Dim response As String, line As String, metablock As String
        Dim metasentences As New List(Of String)

        response = Encoding.ASCII.GetString(data, 0, datasize)

        response = extractcontents(response)

        If response.IndexOf("OPEN", StringComparison.OrdinalIgnoreCase) > -1 Then
            line = AJoin(0, metadatamaincode, "1", "0")
            metasentences.Add(line)
        ElseIf response.IndexOf("CLOSED", StringComparison.OrdinalIgnoreCase) > -1 Then
            line = AJoin(0, metadatamaincode, "1", "1")
            metasentences.Add(line)
        End If

        If metasentences.Count > 0 Then
            metablock = AJoin(1, metasentences.ToArray)
            metadatacallback(clientcontext, deviceid, metablock)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Repeatedly removes the first &lt;...&gt; span, so "&lt;b&gt;OPEN&lt;/b&gt;" becomes "OPEN".
    ''' It stops at a '&lt;' that has no closing '&gt;'.
    ''' </summary>
    Private Function extractcontents(source As String) As String
        Dim pos As Integer, pos2 As Integer

        extractcontents = source
        Do
            pos = extractcontents.IndexOf("<"c)
            If pos = -1 Then Exit Function
            pos2 = extractcontents.IndexOf(">"c, pos)
            If pos2 = -1 Then Exit Function
            extractcontents = extractcontents.Remove(pos, (pos2 - pos) + 1)
        Loop
    End Function

    ''' <summary>
    ''' The output number and pulse1 do not affect the path; every output sends the same CLOSED
    ''' command.
    ''' </summary>
    Private Sub activateoutputcore(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
        Dim path As String

        path = CMDACTIONOUTPUT
        path &= "CLOSED"
        executeget(clientcontext, path, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    Private Sub deactivateoutputcore(clientcontext As Short, output As Integer)
        Dim path As String

        path = CMDACTIONOUTPUT
        path &= "OPEN"
        executeget(clientcontext, path, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    ''' <summary>
    ''' Runs on the thread pool when an activation pulse ends. It unregisters and closes its event
    ''' first, then deactivates only if no newer activation occurred.
    ''' </summary>
    Private Sub deactivateoutputcallback(state As Object, timedOut As Boolean)
        Dim clientcontext As Short, output As Integer, outputstate As cOutputState

        outputstate = DirectCast(state, cOutputState)
        clientcontext = outputstate.clientcontext
        output = outputstate.output

        sessionhandle.WaitOne()
        outputstate.registration.Unregister(Nothing)
        outputstate.waitevent.Close()
        If outputstate.sessionid = activatesessions(output - 1) Then
            deactivateoutputcore(clientcontext, output)
        End If
        sessionhandle.Set()
    End Sub

    ''' <summary>
    ''' The mirror of deactivateoutputcallback: it restores the activated state after a deactivation
    ''' pulse, unless a newer deactivation has occurred.
    ''' </summary>
    Private Sub activateoutputcallback(state As Object, timedOut As Boolean)
        Dim clientcontext As Short, output As Integer, outputstate As cOutputState

        outputstate = DirectCast(state, cOutputState)
        clientcontext = outputstate.clientcontext
        output = outputstate.output

        sessionhandle.WaitOne()
        outputstate.registration.Unregister(Nothing)
        outputstate.waitevent.Close()
        If outputstate.sessionid = deactivatesessions(output - 1) Then
            activateoutputcore(clientcontext, output)
        End If
        sessionhandle.Set()
    End Sub

    ''' <summary>
    ''' Carries the output, its context and the captured session id into the reversal callback,
    ''' along with the handles that callback must release.
    ''' </summary>
    Private Class cOutputState
        Public clientcontext As Short
        Public output As Integer
        Public sessionid As Int64
        Public waitevent As ManualResetEvent
        Public registration As RegisteredWaitHandle
    End Class
End Class
