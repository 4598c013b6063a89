' Parses a camera's MJPEG stream that needs a session UID, and passes JPEG comment viewpoint
' records on as metadata. While pagestatus is 0, response text from page1 is collected until a
' "UID=" line can be read. page2 is then rebuilt with that UID, pagestatus becomes 1, a reconnect
' is requested and the UID is handed to any audio parser. From then on, mjpegdatacallback runs the
' same chunk-resumable state machine as the single-header parser, but it matches two header
' segments around the length digits. Between Attach and Detach, a timer sends a keep-alive request
' with the current UID every 90 seconds.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports atscommon
Imports atscomm
Imports atstiming

Public Class cPanasonicMJPEGParser2
    Inherits cMJPEGParser

    ''' <summary>
    ''' Once the collected UID response is longer than 5120 characters, further chunks are dropped.
    ''' </summary>
    Private Const MAXUIDLENGTH = 5120
    Private Const MAXTEXTLENGTH = 12
    Private Const KEEPALIVEPAGE = "/cgi-bin/keep_alive?mode=jpeg&protocol=http&UID="
    ''' <summary>
    ''' The keep-alive interval, in milliseconds, used for both the first tick and the repeat.
    ''' </summary>
    Private Const KEEPALIVEINTERVAL = 90000

    Private newsample As atscommon.cSample

    'header state machine variables
    Private headerlines() As String
    ''' <summary>
    ''' Segment 0 comes before the length digits and segment 1 after them, starting with the CR that
    ''' ends the digits.
    ''' </summary>
    Private headerbytes() As cBytes

    'parsing state machine variables
    Private headerindex As Integer
    Private readtype As Integer
    Private readoffset As Integer
    Private extractedtext As String
    Private extractedvalue As Integer

    'page variables
    Private basepage As String

    'uid variables
    Private uidresponse As String
    ''' <summary>
    ''' Written by the data callback and read by the timer thread. It is empty until a UID has been
    ''' parsed.
    ''' </summary>
    Private uidvalue As String
    Private keepalivetimer As System.Threading.Timer

    Private audioparser As cPanasonicAudioParser2

    Public Sub New( _
            ByVal address As String, _
            ByVal username As String, _
            ByVal password As String, _
            ByVal timeout As Integer, _
            ByVal usessl As Integer, _
            ByVal deviceid As Short, _
            ByVal deviceport As Integer, _
            ByVal virtualport As Integer, _
            ByVal timer As cTimer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, virtualport, timer, False, True)

        ReDim headerlines(1)
        ReDim headerbytes(1)

        headerlines(0) = "--myboundary" & vbCrLf & "Content-length: "
        headerbytes(0) = New cBytes
        headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))

        headerlines(1) = vbCrLf & "Content-type:image/jpeg" & vbCrLf
        headerbytes(1) = New cBytes
        headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
    End Sub

    ''' <summary>
    ''' Must be called before the UID arrives for the audio parser to receive it.
    ''' </summary>
    Public Sub SetAudioParser(ByVal parser As cPanasonicAudioParser2)
        audioparser = parser
    End Sub

    ''' <summary>
    ''' Only the width goes into the resolution parameter, and compression and rotation are ignored.
    ''' For example, 640x480 at 15 fps gives page2
    ''' "/cgi-bin/jpeg?connect=start&amp;resolution=640&amp;framerate=15&amp;UID=". page1 always
    ''' asks for a UID.
    ''' </summary>
    Public Overrides Sub SetCustomVideoParamsEx(resolutionwidth As Integer, resolutionheight As Integer, framerate As Integer, compression As Integer, rotation As Integer)
        Dim resolutionparam As String
        Dim framerateparam As String

        'param1 resolution
        'param2 framerate
        resolutionparam = String.Empty
        framerateparam = String.Empty

        If resolutionwidth > 0 And resolutionheight > 0 Then resolutionparam = "resolution=" & cConvert.ToString(resolutionwidth)
        If framerate > 0 Then framerateparam = "framerate=" & cConvert.ToString(framerate)

        'page1
        Me.page1 = "/cgi-bin/getuid?FILE=2&vcodec=jpeg&Reply=info"

        'build page2
        Me.page2 = "/cgi-bin/jpeg?connect=start"
        If resolutionparam <> String.Empty Then Me.page2 = Me.page2 & "&" & resolutionparam
        If framerateparam <> String.Empty Then Me.page2 = Me.page2 & "&" & framerateparam

        Me.page2 = Me.page2 & "&UID="

        basepage = Me.page2
    End Sub

    Public Overrides Sub Attach()
        MyBase.Attach()

        ' The first tick comes 90 s after Attach and then every 90 s. Ticks do nothing until a UID
        ' is known.
        keepalivetimer = New System.Threading.Timer(AddressOf keepalivetimercallback, Nothing, KEEPALIVEINTERVAL, KEEPALIVEINTERVAL)
    End Sub

    Public Overrides Sub Detach()
        If keepalivetimer IsNot Nothing Then
            ' Stops further ticks before disposing the timer.
            keepalivetimer.Change(-1, -1)
            keepalivetimer.Dispose()
        End If

        MyBase.Detach()
    End Sub

    ''' <summary>
    ''' At the start of a UID-stage response, clears any earlier text and UID so parsing starts
    ''' fresh.
    ''' </summary>
    Protected Overrides Sub onresponseheaders(ByVal response As System.Net.HttpWebResponse)
        Select Case Me.pagestatus
            Case 0
                uidresponse = String.Empty
                uidvalue = String.Empty
        End Select
    End Sub

    ''' <summary>
    ''' Chunks of the UID response are added to uidresponse until parseuidresponse finds a complete
    ''' UID line. After that, pagestatus 1 routes every later chunk past this branch to the MJPEG
    ''' parsing.
    ''' </summary>
    Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim dataindex As Integer
        Dim len2 As Integer
        Dim tempchar As String
        Dim i As Integer
        Dim tempbyte As Byte

        'get uid
        If Me.pagestatus = 0 Then
            'append response
            If uidresponse.Length > MAXUIDLENGTH Then Exit Sub
            ' The full text is re-parsed on each chunk, because the UID line may arrive split
            ' across chunks.
            uidresponse = uidresponse & System.Text.Encoding.ASCII.GetString(data, 0, datasize)

            'parse response
            If Not parseuidresponse(uidresponse) Then Exit Sub

            'rewrite page
            Me.page2 = basepage & uidvalue

            Me.pagestatus = 1
            internalreconnect(Nothing)

            If audioparser IsNot Nothing Then
                audioparser.SetUID(uidvalue)
            End If
            Exit Sub
        End If

        'parse mjpeg
        If startflag Then
            startflag = False

            headerindex = 0
            readtype = 0
            readoffset = 0
            extractedtext = String.Empty
        End If

        While True
            Select Case readtype
                Case 0   'read header
                    len2 = headerbytes(headerindex).bytes.Length - readoffset
                    If datasize - dataindex < len2 Then len2 = datasize - dataindex
                    For i = 0 To len2 - 1
                        If data(dataindex + i) <> headerbytes(headerindex).bytes(readoffset + i) Then
                            parseerror = True
                            Exit Sub
                        End If
                    Next

                    dataindex = dataindex + len2
                    readoffset = readoffset + len2
                    ' Segment 0 leads to the length digits, and segment 1 leads to the scan for
                    ' the first 0xFF byte.
                    If readoffset = headerbytes(headerindex).bytes.Length Then
                        If headerindex = 0 Then
                            readoffset = 0
                            readtype = 1
                        ElseIf headerindex = 1 Then
                            readoffset = 0
                            readtype = 4
                        End If
                    End If
                Case 1   'read number
                    len2 = datasize - dataindex
                    For i = 0 To len2 - 1
                        tempchar = Chr(data(dataindex))
                        readoffset = readoffset + 1
                        dataindex = dataindex + 1

                        If readoffset = 13 AndAlso tempchar <> vbCr Then
                            parseerror = True
                            Exit Sub
                        End If

                        If tempchar = vbCr Then
                            If Not cCommon.ParseValue(extractedtext.Trim, extractedvalue) Then
                                parseerror = True
                                Exit Sub
                            End If
                            extractedtext = String.Empty

                            If extractedvalue < 1 Or extractedvalue > 2 * 1024 * 1024 * 10 Then
                                parseerror = True
                                Exit Sub
                            End If

                            createsample()

                            readoffset = 0
                            ' The CR that ended the digits is also the first byte of segment 1.
                            ' Stepping dataindex back by one makes the header match read it again.
                            ' For example, in "5000", CR, LF, "Content-type:image/jpeg", CR, LF,
                            ' that CR both ends the number and begins the matched segment.
                            readtype = 0
                            headerindex = 1
                            dataindex = dataindex - 1
                            Exit For
                        Else
                            extractedtext = extractedtext & tempchar
                        End If
                    Next
                Case 2   'read data
                    len2 = extractedvalue - readoffset
                    If datasize - dataindex < len2 Then len2 = datasize - dataindex
                    Buffer.BlockCopy(data, dataindex, newsample.samplebuffer, readoffset + 28, len2)

                    readoffset = readoffset + len2
                    dataindex = dataindex + len2
                    If readoffset = extractedvalue Then
                        firesample(Me.deviceid, newsample)
                        readoffset = 0
                        readtype = 3
                    End If
                Case 3   'read empty space
                    len2 = datasize - dataindex
                    For i = 0 To len2 - 1
                        tempbyte = data(dataindex)

                        If tempbyte <> &HA And tempbyte <> &HD Then
                            'end of empty field reached
                            readoffset = 0
                            readtype = 0
                            ' After a frame, matching restarts at segment 0, the boundary.
                            headerindex = 0 'read header without terminator
                            Exit For
                        End If

                        dataindex = dataindex + 1
                    Next
                Case 4
                    len2 = datasize - dataindex
                    For i = 0 To len2 - 1
                        tempbyte = data(dataindex)
                        If tempbyte = &HFF Then
                            readoffset = 0
                            readtype = 2
                            Exit For
                        End If

                        dataindex = dataindex + 1
                    Next
            End Select

            If dataindex = datasize Then Exit While
        End While
    End Sub

    Protected Overrides Sub jpegcommentcallback(ByVal comment() As Byte, ByVal size As Integer)
        Dim commentoffset As Integer
        Dim len3 As Integer
        Dim commenttype As Integer
        Dim i As Integer

        commentoffset = 2
        While True
            If commentoffset + 4 > size Then Exit While

            commenttype = cBitPower.FastConvert2(comment, commentoffset)
            len3 = cBitPower.FastConvert2(comment, commentoffset + 2)

            ' A length below 1 would never advance the offset, and a record running past size
            ' cannot be read, so either one stops the walk. Otherwise the records are read as in
            ' the single-header parser.
            If len3 < 1 Then Exit While
            If commentoffset + len3 > size Then Exit While

            Select Case commenttype
                Case &H10   'viewpoint
                    If len3 < 20 Then Exit While
                    Dim textlength As Integer
                    textlength = cBitPower.FastConvert2(comment, commentoffset + 8)
                    If 20 + textlength > len3 Then Exit While

                    Dim param As String
                    Dim startdetected As Boolean

                    startdetected = False
                    For i = commentoffset + 20 To commentoffset + 20 + textlength - 1
                        If comment(i) > 0 Then
                            startdetected = True
                            Exit For
                        End If
                    Next
                    param = AJoin(0, metadatamaincode, "1", IIf(startdetected, "1", "0"), "1")

                    metadatacallback(metadatacontextproperty, Me.deviceid, param)
                    Exit While
                Case &H11 'reserved
                Case &H12 'reserved
                Case &HF 'reserved
                Case Else
            End Select

            commentoffset = commentoffset + len3
        End While
    End Sub

    ''' <summary>
    ''' Fills the same 28-byte header as the single-header parser: the 0xCC marker, the short 1, the
    ''' device id, the absolute timestamp, the total size of 28 plus the length, and the relative
    ''' timestamp.
    ''' </summary>
    Private Sub createsample()
        Dim size As Integer
        Dim timestamp As Long
        Dim resvshort As Short

        newsample = New cSample

        newsample.deviceid = Me.deviceid
        newsample.absolutetimestamp = Me.timer.GetAbsoluteTimeStamp
        newsample.relativetimestamp = Me.timer.GetRelativeTimeStamp
        newsample.size = 28 + extractedvalue
        newsample.mediatype = 0
        newsample.mediasubtype = 1
        newsample.specialdatasize = newsample.size
        newsample.specialvideokeyframe = True

        ReDim newsample.samplebuffer(newsample.size - 1)

        With newsample
            .samplebuffer(0) = &HCC
            .samplebuffer(1) = &HCC
            resvshort = 1
            Buffer.BlockCopy(BitConverter.GetBytes(resvshort), 0, .samplebuffer, 2, 2)
            resvshort = .deviceid
            Buffer.BlockCopy(BitConverter.GetBytes(resvshort), 0, .samplebuffer, 4, 2)
            timestamp = .absolutetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(timestamp), 0, .samplebuffer, 6, 8)
            size = .size
            Buffer.BlockCopy(BitConverter.GetBytes(size), 0, .samplebuffer, 14, 4)
            timestamp = .relativetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(timestamp), 0, .samplebuffer, 18, 8)
        End With
    End Sub

    ''' <summary>
    ''' Returns True only once a CR or LF follows "UID=", and takes the text between them. For
    ''' example, "UID=ab12" followed by CR LF gives "ab12". Without a terminator it returns False
    ''' and waits for more data.
    ''' </summary>
    Private Function parseuidresponse(ByVal response As String) As Boolean
        Dim uidindex As Integer
        Dim terminatorindex As Integer

        uidindex = response.IndexOf("UID=", System.StringComparison.InvariantCulture)
        If uidindex > -1 Then
            terminatorindex = response.IndexOfAny({ControlChars.Lf, ControlChars.Cr}, uidindex)
            If terminatorindex > -1 Then
                uidvalue = response.Substring(uidindex + 4, terminatorindex - uidindex - 4)
                Return True
            End If
        End If

        Return False
    End Function

    Private Sub keepalivetimercallback(ByVal state As Object)
        Dim auid As String

        ' Copies the UID once, so the empty check and the request use the same string.
        auid = uidvalue
        If auid = String.Empty Then Exit Sub

        executeget(-2, KEEPALIVEPAGE & auid, "", False, Nothing, Nothing, "", "")
    End Sub

    Private Class cBytes
        Public bytes() As Byte
    End Class

End Class
