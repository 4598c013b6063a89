' Drives a camera's digital inputs and outputs over HTTP, with every request gated on a NOBSESS
' cookie. A timer fetches the index page; onexecuteresult stores the cookie from that response,
' and getcustomheaders wraps it as a Cookie header or returns Nothing, in which case CheckInput
' and the output calls send nothing. CheckInput polls a page whose reply length depends on the
' requested motion, face and analytics blocks; checkinputdatacallback decodes it into metadata
' strings and reschedules the cookie fetch on a length mismatch. Timed outputs register a one-shot
' thread-pool wait that reverses the switch, and per-output counters let a newer call cancel that
' reversal.
Imports atscomm


Public Class cSanyoIOParser
    Inherits cIOParser


    '/****************************************************************************
    '*
    '*       constants
    '*
    '****************************************************************************

    '/* pages */
    Private Const CMDNOBSESS As String = "/index.html"
    Private Const CMDCHECKINPUT As String = "/liveimg.cgi?pol=1"
    ''' <summary>
    ''' The port parameter gets the output number minus one, so output 1 is sent as port=0.
    ''' </summary>
    Private Const CMDACTIONOUTPUTOFF As String = "/cgi-bin/opecmd.cgi?ope=53&num=0&port="
    Private Const CMDACTIONOUTPUTON As String = "/cgi-bin/opecmd.cgi?ope=53&num=1&port="


    '/* timer */
    Private Const NOBSESSGETINTERVAL1 As Integer = 100
    ''' <summary>
    ''' The cookie page is first fetched 100 ms after construction and then every 300000 ms, that is
    ''' five minutes.
    ''' </summary>
    Private Const NOBSESSGETINTERVAL2 As Integer = 300000


    '/* polling */
    Private Const FOOTERSIZE As Integer = 48
    ''' <summary>
    ''' Poll reply sizes: the footer always, plus each requested block; with motion, face and
    ''' analytics the expected reply is 48+32+32+2 = 114 bytes.
    ''' </summary>
    Private Const MOTIONSIZE As Integer = 32
    Private Const FACESIZE As Integer = 32
    Private Const ANALYTICSSIZE As Integer = 2


    '/****************************************************************************
    '*
    '*       member classes
    '*
    '****************************************************************************

    Private Class cOutputState
        ''' <summary>
        ''' Carries what a timed reversal needs; sessionid is the output's counter value when the
        ''' reversal was scheduled, and the callback acts only if no later call has moved that
        ''' counter.
        ''' </summary>
        Public clientcontext As Short
        Public output As Integer
        Public sessionid As Long
        Public waitevent As Threading.ManualResetEvent
        Public registration As Threading.RegisteredWaitHandle
    End Class


    '/****************************************************************************
    '*
    '*       member variables
    '*
    '****************************************************************************

    '/* outputsession */
    Private sessionhandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Per-output call counters indexed by output minus one, so only outputs 1 to 8 fit; activation
    ''' and deactivation keep separate counters.
    ''' </summary>
    Private activatesessions(7) As Long
    Private deactivatesessions(7) As Long


    '/* cookie thread */
    Private nobsesshandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' nobsesshandle serves as a lock around nobsessvalue, which the timer's response handler
    ''' writes and getcustomheaders reads.
    ''' </summary>
    Private nobsessvalue As String
    ''' <summary>
    ''' Guards the timer reference so the disposal in ondetach cannot interleave with the reschedule
    ''' in checkinputdatacallback.
    ''' </summary>
    Private nobsesstimerhandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Created stopped; the constructor starts it.
    ''' </summary>
    Private nobsesstimer As New Threading.Timer(AddressOf nobsesstimercallback, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)


    '/* polling parameters */
    Private maxinputs As Integer
    Private pollincludemotion As Boolean
    Private pollincludeface As Boolean
    Private pollincludeanalytics As Boolean
    Private pollurl As String
    ''' <summary>
    ''' Exact byte count a poll reply must have; any other length is treated as a failed poll.
    ''' </summary>
    Private pollingsize As Integer


    '/****************************************************************************
    '*
    '*       constructors
    '*
    '****************************************************************************

    '/* constructor with parameters */
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal inputs As Integer, ByVal includemotion As Boolean, ByVal includeface As Boolean, ByVal includeanalytics As Boolean)
        '/* set internal variables */
        MyBase.New(address, username, password, timeout, usessl, deviceid)


        '/* initialize polling */
        maxinputs = inputs
        pollincludemotion = includemotion
        pollincludeface = includeface
        pollincludeanalytics = includeanalytics
        pollurl = CMDCHECKINPUT

        pollingsize = FOOTERSIZE


        '/* add motion/face/analytics */
        If includemotion Then
            pollurl = pollurl & "&motion=1"
            pollingsize = pollingsize + MOTIONSIZE
        End If

        If includeface Then
            pollurl = pollurl & "&face=1"
            pollingsize = pollingsize + FACESIZE
        End If

        If includeanalytics Then
            pollurl = pollurl & "&analytics=1"
            pollingsize = pollingsize + ANALYTICSSIZE
        End If

        '/* start timer */
        nobsesstimer.Change(NOBSESSGETINTERVAL1, NOBSESSGETINTERVAL2)
    End Sub


    '/****************************************************************************
    '*
    '*       virtual functions
    '*
    '****************************************************************************

    Public Overrides Sub CheckInput(ByVal clientcontext As Short, ByVal inputs() As Integer)
        '/* get custom headers for request */
        Dim customheaders As Net.WebHeaderCollection = getcustomheaders()

        ' Until a cookie has been captured the poll is skipped without sending a request.
        If customheaders Is Nothing Then Return


        '/* set command */
        Dim command As String = pollurl


        '/* execute */
        executeget(clientcontext, command, "CMDCHECKINPUT", True, Nothing, customheaders, "", "")
    End Sub


    ''' <summary>
    ''' pulse1 at Integer.MaxValue leaves the output on; a smaller value is the wait in milliseconds
    ''' before a scheduled switch-off.
    ''' </summary>
    Public Overrides Sub ActivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        '/* get custom headers for request */
        Dim customheaders As Net.WebHeaderCollection = getcustomheaders()

        If customheaders Is Nothing Then Return


        ' sessionhandle serializes the counters with the reversal callbacks, which run on
        ' thread-pool threads.
        sessionhandle.WaitOne()


        '/* activate core output and check if it deactivates after a fixed time */
        activateoutputcore2(clientcontext, customheaders, output, pulse1)


        '/* increment session*/
        activatesessions(output - 1) = activatesessions(output - 1) + 1
        ' The counter is bumped before the snapshot, so only the newest activation's reversal
        ' fires: activating with 2000 ms (id 1) then 5000 ms (id 2) makes the first callback
        ' compare 1 with 2 and skip, and the output goes off after the second.
        If pulse1 < Integer.MaxValue Then
            Dim outputstate As New cOutputState
            outputstate.clientcontext = clientcontext
            outputstate.output = output
            outputstate.sessionid = activatesessions(output - 1)
            outputstate.waitevent = New Threading.ManualResetEvent(False)
            ' The event is only created and closed, never set, so the wait times out after pulse1
            ' and, with executeOnlyOnce True, the callback runs once.
            outputstate.registration = System.Threading.ThreadPool.RegisterWaitForSingleObject(outputstate.waitevent, AddressOf deactivateoutputcallback, outputstate, pulse1, True)
        End If

        sessionhandle.Set()
    End Sub


    ''' <summary>
    ''' Mirrors ActivateOutput: a finite pulse1 schedules the output to be switched back on, and a
    ''' newer DeactivateOutput on the same output cancels that.
    ''' </summary>
    Public Overrides Sub DeactivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        '/* get custom headers for request */
        Dim customheaders As Net.WebHeaderCollection = getcustomheaders()

        If customheaders Is Nothing Then Return


        sessionhandle.WaitOne()


        '/* deactivate the output and schedule output check */
        deactivateoutputcore2(clientcontext, customheaders, output)


        '/* increment session*/
        deactivatesessions(output - 1) = deactivatesessions(output - 1) + 1
        If pulse1 < Integer.MaxValue Then
            '/* add deactivation callback */
            Dim outputstate As New cOutputState
            outputstate.clientcontext = clientcontext
            outputstate.output = output
            outputstate.sessionid = deactivatesessions(output - 1)
            outputstate.waitevent = New Threading.ManualResetEvent(False)
            outputstate.registration = System.Threading.ThreadPool.RegisterWaitForSingleObject(outputstate.waitevent, AddressOf activateoutputcallback, outputstate, pulse1, True)
        End If

        sessionhandle.Set()
    End Sub


    Protected Overrides Sub ondetach()
        ' Taking the handle first keeps a concurrent reschedule from touching a disposed timer;
        ' setting the field to Nothing lets that code skip it afterwards.
        nobsesstimerhandle.WaitOne()


        nobsesstimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        nobsesstimer.Dispose()
        nobsesstimer = Nothing


        nobsesstimerhandle.Set()
    End Sub


    Protected Overrides Sub onexecuteresult(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As Net.HttpWebResponse)
        ' Only the timer's cookie fetch is inspected; results of polls and output commands are
        ' ignored here.
        If command <> "CMDACTIONNOBSESS" Then Return
        If response Is Nothing Then Return


        Dim semiindex As Integer
        Dim setcookie As String
        Try
            setcookie = response.Headers("Set-Cookie")

        Catch ex As Exception
            Return
        End Try
        If setcookie Is Nothing Then Return


        setcookie = setcookie.Trim


        ' Same NOBSESS extraction as at attach time; the value is replaced only by a non-empty
        ' one, so a fetch without a usable cookie keeps the previous value.
        If setcookie.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
            '/* extract from value */
            semiindex = setcookie.IndexOf(";"c)
            If semiindex = -1 Then Return


            '/* extract cookie value */
            setcookie = setcookie.Substring(8, semiindex - 8)
            setcookie = setcookie.Trim
            If setcookie = String.Empty Then Return


            nobsesshandle.WaitOne()
            nobsessvalue = setcookie
            nobsesshandle.Set()
        End If
    End Sub


    Protected Overrides Function checkinputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean
        '/* apply periodic approach on connection error */
        If datasize <> pollingsize Then
            ' A reply of any other length, such as an error page, pulls the next cookie fetch
            ' forward to 500 ms while keeping the five-minute period.
            nobsesstimerhandle.WaitOne()

            If nobsesstimer IsNot Nothing Then nobsesstimer.Change(500, NOBSESSGETINTERVAL2)

            nobsesstimerhandle.Set()


            Return False
        End If


        Dim fullstring As String
        Dim substring As String
        Dim cnt As Integer
        Dim newitems As New List(Of String)


        '/* process input */
        Dim inputvalues As Integer = data(33)

        ' Input states are the bits of byte 33, bit n for input n+1; with data(33) = 5 inputs 1
        ' and 3 read 1, and because isbitset masks the bit to 0-7, input 9 repeats input 1.
        For index As Integer = 0 To maxinputs - 1
            cnt = index + 1

            '/* create substring */
            substring = AJoin(0, metadatamaincode, cConvert.ToString(cnt), IIf(isbitset(inputvalues, index), "1", "0"))
            newitems.Add(substring)
        Next index


        '/* add eventsinks */
        If newitems.Count > 0 Then
            fullstring = AJoin(1, newitems.ToArray)
            ' Input states are reported with the caller's clientcontext, while the event items
            ' below use -2.
            metadatacallback(clientcontext, deviceid, fullstring)
        End If


        '/* clear data */
        newitems.Clear()


        '/* process motion */
        If pollincludemotion Then
            '/* check if any motion detected */
            Dim motiondetected As Boolean = False
            ' Motion is eight UInt32 values starting right after the 48-byte footer; any nonzero
            ' value counts as motion.
            For index As Integer = 0 To 8 * 4 - 1 Step 4
                Dim motionvalue As UInt32 = BitConverter.ToUInt32(data, FOOTERSIZE + index)
                If motionvalue > 0 Then
                    motiondetected = True
                    Exit For
                End If
            Next index


            ' Motion is reported under the first foreign code, whereas face and analytics use the
            ' last one.
            substring = AJoin(0, metadataforeigncodes(0), "1", IIf(motiondetected, "1", "0"), "1")


            '/* add eventsink */
            newitems.Add(substring)
        End If


        '/* process face */
        If pollincludeface Then
            '/* check if any face detected */
            Dim facedetected As Boolean = False
            For index As Integer = 0 To 8 * 4 - 1 Step 4
                ' Face data is eight UInt32 values after the motion block, when that is polled.
                Dim facevalue As UInt32 = BitConverter.ToUInt32(data, If(pollincludemotion, MOTIONSIZE, 0) + FOOTERSIZE + index)
                If facevalue > 0 Then
                    facedetected = True
                    Exit For
                End If
            Next index


            '/* add eventsink */
            substring = AJoin(0, metadataforeigncodes(UBound(metadataforeigncodes)), cConvert.ToString(31), IIf(facedetected, "1", "0"))
            newitems.Add(substring)
        End If


        '/* process analytics */
        If pollincludeanalytics Then
            ' Analytics flags are the last two bytes.
            Dim digitalmotiondetected As Byte = data(pollingsize - ANALYTICSSIZE)
            Dim missingobjectdetected As Byte = data(pollingsize - ANALYTICSSIZE + 1)


            '/* add eventsink */
            substring = AJoin(0, metadataforeigncodes(UBound(metadataforeigncodes)), cConvert.ToString(21), IIf(digitalmotiondetected > 0, "1", "0"))
            ' Analytics use id 21 for digital motion and id 20 for missing object, as face uses id
            ' 31, all under the last foreign code.
            newitems.Add(substring)


            '/* add eventsink */
            substring = AJoin(0, metadataforeigncodes(UBound(metadataforeigncodes)), cConvert.ToString(20), IIf(missingobjectdetected > 0, "1", "0"))
            newitems.Add(substring)
        End If


        If newitems.Count > 0 Then
            fullstring = AJoin(1, newitems.ToArray)
            ' Event states go out with clientcontext -2, the same value the timer uses for its own
            ' requests.
            metadatacallback(-2, deviceid, fullstring)
        End If


        Return True
    End Function


    ''' <summary>
    ''' Builds the switch-on URL for port output minus one and sends it without waiting for data;
    ''' pulse1 does not affect the request.
    ''' </summary>
    Private Sub activateoutputcore2(ByVal clientcontext As Short, ByVal customheaders As Net.WebHeaderCollection, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim command As String = CMDACTIONOUTPUTON
        command = command & cConvert.ToString(output - 1)
        executeget(clientcontext, command, "CMDACTIONOUTPUT", False, Nothing, customheaders, "", "")
    End Sub


    Private Sub deactivateoutputcore2(ByVal clientcontext As Short, ByVal customheaders As Net.WebHeaderCollection, ByVal output As Integer)
        Dim command As String = CMDACTIONOUTPUTOFF
        command = command & cConvert.ToString(output - 1)
        executeget(clientcontext, command, "CMDACTIONOUTPUT", False, Nothing, customheaders, "", "")
    End Sub


    ''' <summary>
    ''' Runs when an activation's pulse expires: under sessionhandle it unregisters the wait and
    ''' closes the event, then switches off only if the stored sessionid still matches
    ''' activatesessions, meaning no later ActivateOutput on that output.
    ''' </summary>
    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim clientcontext As Short

        '/* get custom headers for request */
        Dim customheaders As Net.WebHeaderCollection = getcustomheaders()

        If customheaders Is Nothing Then Return


        Dim output As Integer
        With CType(state, cOutputState)
            clientcontext = .clientcontext
            output = .output
            sessionhandle.WaitOne()
            .registration.Unregister(Nothing)
            .waitevent.Close()
            If .sessionid = activatesessions(output - 1) Then
                deactivateoutputcore2(clientcontext, customheaders, output)
            End If
            sessionhandle.Set()
        End With
    End Sub


    ''' <summary>
    ''' Counterpart for a timed deactivation: switches the output back on only if no later
    ''' DeactivateOutput on it has moved deactivatesessions.
    ''' </summary>
    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim clientcontext As Short

        '/* get custom headers for request */
        Dim customheaders As Net.WebHeaderCollection = getcustomheaders()

        If customheaders Is Nothing Then Return


        Dim output As Integer
        With CType(state, cOutputState)
            clientcontext = .clientcontext
            output = .output
            sessionhandle.WaitOne()
            .registration.Unregister(Nothing)
            .waitevent.Close()
            If .sessionid = deactivatesessions(output - 1) Then
                activateoutputcore2(clientcontext, customheaders, output)
            End If
            sessionhandle.Set()
        End With
    End Sub


    ''' <summary>
    ''' Copies the cookie under nobsesshandle into a new header collection per request; a Nothing
    ''' string equals String.Empty in Visual Basic, so before the first cookie arrives this returns
    ''' Nothing and callers skip their request.
    ''' </summary>
    Private Function getcustomheaders() As Net.WebHeaderCollection
        '/* get control handle */
        nobsesshandle.WaitOne()


        '/* add nobsess cookie */
        Dim customheaders As Net.WebHeaderCollection = Nothing
        If nobsessvalue <> String.Empty Then
            customheaders = New Net.WebHeaderCollection
            customheaders.Add(Net.HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";")
        End If


        '/* release control handle */
        nobsesshandle.Set()

        Return customheaders
    End Function


    Private Sub nobsesstimercallback(ByVal state As Object)
        '/* execute command */
        Dim command As String = CMDNOBSESS
        ' The fetch carries no cookie header and uses clientcontext -2; onexecuteresult recognises
        ' its response by the command name.
        executeget(-2, command, "CMDACTIONNOBSESS", False, Nothing, Nothing, "", "")
    End Sub


    Private Function isbitset(ByVal b As Byte, ByVal bit As Integer) As Boolean
        ' bit is masked with 7, so for b = 4 both bit 2 and bit 10 read as set.
        Return ((b >> (bit And 7)) And 1) = 1
    End Function
End Class
