' Controls a camera's alarm outputs and reads its alarm inputs through HTTP GET requests, and
' reports input states as metadata. CheckInput sends one query for all terminals, and
' checkinputdatacallback turns the reply's "terminal N: high/low" lines into joined metadata
' entries. ActivateOutput and DeactivateOutput send the output command and, when a finite pulse1
' is given, schedule a thread-pool callback that sends the opposite command after pulse1
' milliseconds. Per-output call counters, read and written only while sessionhandle is held, let a
' scheduled reversal be skipped when a newer call of the same kind has happened since. Outputs are
' numbered from 1 and index arrays of eight entries, so only outputs 1 to 8 fit.
Imports System.Threading
Imports atscommon
Imports atscomm

Public Class cPanasonicIOParser
    Inherits cIOParser

    Private Const CMDCHECKINPUT = "/cgi-bin/get_io?command=all"
    Private Const CMDACTIONOUTPUT = "/cgi-bin/pioctrl?almtrm="

    ''' <summary>
    ''' Acts as a lock: it starts signaled, WaitOne takes it and Set releases it, so only one thread
    ''' at a time sends commands or touches the session counters.
    ''' </summary>
    Private sessionhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Number of activations per output, at index output - 1. A timed reversal stores the count it
    ''' was scheduled under and acts only if the count is unchanged.
    ''' </summary>
    Private activatesessions(7) As Long
    Private deactivatesessions(7) As Long

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short)
        MyBase.New(address, username, password, timeout, usessl, deviceid)
    End Sub

    Public Overrides Sub CheckInput(ByVal clientcontext As Short, ByVal inputs() As Integer)
        ' An empty inputs array sends nothing. Otherwise its contents are not used, because the
        ' request always asks for every terminal.
        If UBound(inputs) = -1 Then Exit Sub
        Dim page As String

        page = CMDCHECKINPUT
        executeget(clientcontext, page, "CMDCHECKINPUT", True, Nothing, Nothing, "", "")
    End Sub

    Public Overrides Sub ActivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        sessionhandle.WaitOne()
        Try
            activateoutputcore(clientcontext, output, pulse1)
            ' The counter is raised after the command is sent, and the pulse state takes the new
            ' value. For example, output 3 pulsed for 500 ms moves activatesessions(2) from 0 to
            ' 1. If output 3 is activated again before the 500 ms pass, the count becomes 2, and
            ' the first callback sees 1 <> 2 and leaves the output on.
            activatesessions(output - 1) = activatesessions(output - 1) + 1

            ' The default of Integer.MaxValue means no pulse, so the output keeps its new state.
            If pulse1 < Integer.MaxValue Then
                Dim state As New cOutputState
                state.clientcontext = clientcontext
                state.output = output
                state.sessionid = activatesessions(output - 1)
                state.waitevent = New ManualResetEvent(False)
                ' Nothing ever signals waitevent, so the registration fires only on timeout after
                ' pulse1 ms, and only once. Because sessionhandle is still held here, the callback
                ' blocks at its WaitOne until this method releases it, so registration is assigned
                ' before the callback uses it.
                state.registration = ThreadPool.RegisterWaitForSingleObject(state.waitevent, AddressOf deactivateoutputcallback, state, pulse1, True)
            End If
        Finally
            sessionhandle.Set()
        End Try
    End Sub

    Public Overrides Sub DeactivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        sessionhandle.WaitOne()
        Try
            deactivateoutputcore(clientcontext, output)
            ' This mirrors ActivateOutput: only deactivations are counted here, and a pulse
            ' schedules a re-activation.
            deactivatesessions(output - 1) = deactivatesessions(output - 1) + 1

            If pulse1 < Integer.MaxValue Then
                Dim state As New cOutputState
                state.clientcontext = clientcontext
                state.output = output
                state.sessionid = deactivatesessions(output - 1)
                state.waitevent = New ManualResetEvent(False)
                state.registration = ThreadPool.RegisterWaitForSingleObject(state.waitevent, AddressOf activateoutputcallback, state, pulse1, True)
            End If
        Finally
            sessionhandle.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the reply as ASCII and reads lines such as "terminal 2: low". That example gives
    ''' contact 2 and state 1, which is joined as AJoin(0, metadatamaincode, "2", "1"). "high" maps
    ''' to 0 and "low" to 1. It returns True on every path.
    ''' </summary>
    Protected Overrides Function checkinputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean
        Dim contact As Integer
        Dim contactstate As Integer
        Dim contactstatename As String
        Dim param As String
        Dim params() As String

        Dim result As New List(Of String)
        Dim pageresult As String
        Dim topresult As String

        Dim lines() As String
        Dim line As String

        'parse response
        pageresult = System.Text.Encoding.ASCII.GetString(data, 0, datasize)
        ' Splits on CRLF only, and empty lines are dropped.
        lines = pageresult.Split(New String(0) {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

        If UBound(lines) = -1 Then Return True

        For Each line In lines
            params = line.Split(":"c)
            ' A line must contain exactly one colon. A line with more colons, or none, is skipped.
            If UBound(params) <> 1 Then Continue For
            params(0) = params(0).Trim

            'check terminal
            If Not params(0).StartsWith("terminal ", StringComparison.OrdinalIgnoreCase) Then Continue For
            ' The 9 is the length of "terminal ", so what remains is the terminal number.
            params(0) = params(0).Substring(9)
            If Not cCommon.ParseValue(params(0), contact) Then Continue For

            ' Terminal numbers above 8 are ignored.
            If contact <= 8 Then
                params(1) = params(1).Trim
                Select Case params(1).ToLowerInvariant
                    Case "high"
                        contactstate = 0
                    Case "low"
                        contactstate = 1
                    Case Else
                        Continue For
                End Select

                contactstatename = cConvert.ToString(contact)
                param = cConvert.ToString(contactstate)
                topresult = AJoin(0, metadatamaincode, contactstatename, param)
                result.Add(topresult)
            End If
        Next

        'final callback
        If result.Count > 0 Then
            pageresult = AJoin(1, result.ToArray)
            metadatacallback(clientcontext, deviceid, pageresult)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the "nc" command. Output 1 omits almtrmno, and other outputs add it; for example,
    ''' output 3 gives "/cgi-bin/pioctrl?almtrm=nc&amp;almtrmno=3". pulse1 is not used here.
    ''' </summary>
    Private Sub activateoutputcore(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim page As String

        page = CMDACTIONOUTPUT & "nc"
        If output > 1 Then page = page & "&almtrmno=" & cConvert.ToString(output)
        executeget(clientcontext, page, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    Private Sub deactivateoutputcore(ByVal clientcontext As Short, ByVal output As Integer)
        Dim page As String

        ' The "no" command is built like the activate command, including leaving out the number
        ' for output 1.
        page = CMDACTIONOUTPUT & "no"
        If output > 1 Then page = page & "&almtrmno=" & cConvert.ToString(output)
        executeget(clientcontext, page, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the pulse time elapses. It unregisters the wait and closes
    ''' the event, then deactivates only if no later activation of the same output has raised the
    ''' counter.
    ''' </summary>
    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim clientcontext As Short
        Dim output As Integer
        Dim cstate As cOutputState

        cstate = state
        clientcontext = cstate.clientcontext
        output = cstate.output

        sessionhandle.WaitOne()
        cstate.registration.Unregister(Nothing)
        cstate.waitevent.Close()
        If cstate.sessionid = activatesessions(output - 1) Then
            deactivateoutputcore(clientcontext, output)
        End If
        sessionhandle.Set()
    End Sub

    ''' <summary>
    ''' Mirrors deactivateoutputcallback: it re-activates after a timed deactivation unless a later
    ''' deactivation has raised deactivatesessions.
    ''' </summary>
    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim clientcontext As Short
        Dim output As Integer
        Dim cstate As cOutputState

        cstate = state
        clientcontext = cstate.clientcontext
        output = cstate.output

        sessionhandle.WaitOne()
        cstate.registration.Unregister(Nothing)
        cstate.waitevent.Close()
        If cstate.sessionid = deactivatesessions(output - 1) Then
            activateoutputcore(clientcontext, output)
        End If
        sessionhandle.Set()
    End Sub

    ''' <summary>
    ''' Carries everything a pulse callback needs, including its own registration so the callback
    ''' can unregister itself.
    ''' </summary>
    Private Class cOutputState
        Public clientcontext As Short
        Public output As Integer
        Public sessionid As Long
        Public waitevent As ManualResetEvent
        Public registration As RegisteredWaitHandle
    End Class

End Class
