' Reads dry-contact inputs and drives relays on an ioImage device over HTTP GET. Each request
' reads only one pin, so CheckInput stores a cState per client context listing the requested
' inputs, and checknextinputnumber sends one request at a time. checkinputdatacallback records
' each answer and requests the next input. Only after the last answer does it report the collected
' sentences and return True. Outputs are set at once, and a finite pulse1 schedules the reverse
' command, which is cancelled if a newer command reaches the same output first.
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


Public Class cioImageIOParser
    Inherits cIOParser

    Private Const CMDCHECKINPUT As String = "/execute.cgi?opname=get_dry_contact_status&pin_id="
    Private Const CMDACTIONOUTPUTBASE As String = "/execute.cgi?opname=set_relay_status&pin_id="
    Private Const CMDACTIONOUTPUTEND1 As String = "&relay_status=TTRelayState_On"
    Private Const CMDACTIONOUTPUTEND2 As String = "&relay_status=TTRelayState_Off"

    ''' <summary>
    ''' Holds one scan in progress per client context. A new CheckInput for the same context
    ''' replaces it.
    ''' </summary>
    Private states As Dictionary(Of Short, cState)
    Private statehandle As AutoResetEvent
    ''' <summary>
    ''' Increases with every scan. A cState's id, passed as userdata, marks answers from a replaced
    ''' scan as stale.
    ''' </summary>
    Private stateid As Int64

    Private sessionhandle As AutoResetEvent
    ''' <summary>
    ''' Per-output command counters, indexed by output-1. A pending reversal acts only if its
    ''' captured id still matches.
    ''' </summary>
    Private activatesessions() As Int64
    Private deactivatesessions() As Int64

    Public Sub New(address As String, username As String, password As String, timeout As Integer, usessl As Integer, deviceid As Short)
        MyBase.New(address, username, password, timeout, usessl, deviceid)

        states = New Dictionary(Of Short, cState)
        statehandle = New AutoResetEvent(True)
        sessionhandle = New AutoResetEvent(True)
        ReDim activatesessions(0 To 7)
        ReDim deactivatesessions(0 To 7)
    End Sub

    Public Overrides Sub CheckInput(clientcontext As Short, inputs() As Integer)
        Dim state As cState, n As Integer

        state = New cState
        state.context = clientcontext
        state.inputcount = 0
        ' Starts at -1 because checknextinputnumber increments before reading.
        state.inputindex = -1
        ' Keeps only the nonzero entries, so {0,2,0,5,0,0,0,0} becomes {2,5} with inputcount 2.
        ' With no entries the array is empty and no request is sent.
        ReDim state.inputs(0 To UBound(inputs))
        For n = 0 To UBound(inputs)
            If inputs(n) > 0 Then
                state.inputs(state.inputcount) = inputs(n)
                state.inputcount += 1
            End If
        Next
        ReDim Preserve state.inputs(0 To state.inputcount - 1)

        statehandle.WaitOne()
        stateid += 1
        state.id = stateid
        If states.ContainsKey(clientcontext) Then
            states(clientcontext) = state
        Else
            states.Add(clientcontext, state)
        End If
        statehandle.Set()

        ' Called after releasing statehandle, because it waits on that handle itself.
        checknextinputnumber(clientcontext)
    End Sub

    Public Overrides Sub ActivateOutput(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
        Dim state As cOutputState

        sessionhandle.WaitOne()
        activateoutputcore(clientcontext, output, pulse1)

        ' Example: activating relay 1 with a 500 ms pulse sets its counter to 1. A second
        ' activation at 300 ms sets it to 2. The first reversal then does nothing, and the second
        ' switches the relay off at 800 ms.
        activatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            state = New cOutputState
            state.clientcontext = clientcontext
            state.output = output
            state.sessionid = activatesessions(output - 1)
            state.waitevent = New ManualResetEvent(False)
            ' The event is never signaled, so the callback runs once after pulse1 ms.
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

    Protected Overrides Function checkinputdatacallback(clientcontext As Short, data() As Byte, datasize As Integer, userdata As Object) As Boolean
        Dim response As String, state As cState, input1 As Integer, line As String, moving As Boolean, metablock As String

        response = Encoding.ASCII.GetString(data, 0, datasize)

        statehandle.WaitOne()
        ' Returns False when no scan exists for this context, or when the answer belongs to a
        ' replaced scan. This keeps the base class from re-arming polling.
        If Not states.ContainsKey(clientcontext) = True Then
            statehandle.Set()
            Return False
        End If
        state = states.Item(clientcontext)
        ' This parses as (state.id = CLng(userdata)) = False, so it is True when the ids differ.
        If state.id = CLng(userdata) = False Then
            statehandle.Set()
            Return False
        End If

        ' inputindex still points at the input whose request produced this answer.
        If state.inputindex < state.inputcount Then
            input1 = state.inputs(state.inputindex)
        Else
            input1 = 0
        End If
        If input1 > 0 Then
            ' An open contact reports value 0, and a closed contact reports 1.
            If response.IndexOf("TTDryContactState_Open", StringComparison.OrdinalIgnoreCase) > -1 Then
                line = AJoin(0, metadatamaincode, cConvert.ToString(input1), "0")
                state.metasentences.Add(line)
            ElseIf response.IndexOf("TTDryContactState_Close", StringComparison.OrdinalIgnoreCase) > -1 Then
                line = AJoin(0, metadatamaincode, cConvert.ToString(input1), "1")
                state.metasentences.Add(line)
            End If
        End If

        moving = state.inputindex + 1 < state.inputcount
        ' Releases the lock before requesting the next input, and returns False so polling is
        ' re-armed only after the final answer.
        If moving Then
            statehandle.Set()
            checknextinputnumber(clientcontext)
            Return False
        End If

        If state.metasentences.Count > 0 Then
            metablock = AJoin(1, state.metasentences.ToArray)
            metadatacallback(clientcontext, deviceid, metablock)
        End If

        ' The finished scan is removed, so later answers for this context are rejected.
        states.Remove(clientcontext)
        statehandle.Set()

        Return True
    End Function

    ''' <summary>
    ''' input1 stays 0 when the list is exhausted, so no request is sent. The scan id is passed as
    ''' userdata so its answer can be matched to this scan.
    ''' </summary>
    Private Sub checknextinputnumber(clientcontext As Short)
        Dim state As cState, input1 As Integer, path As String

        statehandle.WaitOne()
        If Not states.ContainsKey(clientcontext) = True Then
            statehandle.Set()
            Return
        End If

        state = states.Item(clientcontext)
        state.inputindex += 1
        If state.inputindex < state.inputcount Then
            input1 = state.inputs(state.inputindex)
        End If
        ' Released before the request, because the answer's callback waits on statehandle.
        statehandle.Set()

        If input1 > 0 Then
            path = CMDCHECKINPUT & cConvert.ToString(input1)
            executeget(clientcontext, path, "CMDCHECKINPUT", True, state.id, Nothing, "", "")
        End If
    End Sub

    ''' <summary>
    ''' The relay pin number goes into the path. pulse1 is not used here.
    ''' </summary>
    Private Sub activateoutputcore(clientcontext As Short, output As Integer, Optional pulse1 As Integer = Integer.MaxValue)
        Dim path As String

        path = CMDACTIONOUTPUTBASE
        path &= cConvert.ToString(output)
        path &= CMDACTIONOUTPUTEND1
        executeget(clientcontext, path, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    Private Sub deactivateoutputcore(clientcontext As Short, output As Integer)
        Dim path As String

        path = CMDACTIONOUTPUTBASE
        path &= cConvert.ToString(output)
        path &= CMDACTIONOUTPUTEND2
        executeget(clientcontext, path, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    ''' <summary>
    ''' Runs on the thread pool when an activation pulse ends. It releases its wait handles, then
    ''' switches the relay off only if no newer activation occurred.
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
    ''' Switches the relay back on after a deactivation pulse, unless a newer deactivation occurred.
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
    ''' Progress of one input scan: its id, the compacted pin list, the position within it and the
    ''' sentences gathered so far.
    ''' </summary>
    Private Class cState
        Public id As Int64
        Public context As Short
        Public inputcount As Integer
        Public inputindex As Integer
        Public inputs() As Integer
        Public metasentences As List(Of String)

        Public Sub New()
            metasentences = New List(Of String)
        End Sub
    End Class

    Private Class cOutputState
        Public clientcontext As Short
        Public output As Integer
        Public sessionid As Int64
        Public waitevent As ManualResetEvent
        Public registration As RegisteredWaitHandle
    End Class
End Class
