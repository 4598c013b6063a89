' Parses a camera's multipart MJPEG stream into samples that each start with a 28-byte header, and
' turns viewpoint records found in JPEG comments into metadata. SetCustomVideoParamsEx builds the
' request path in page1 from the video settings and the virtual port. mjpegdatacallback is a
' byte-level state machine whose position survives between chunks in readtype, readoffset and
' headerindex. It matches the fixed boundary text, reads the length digits up to CR, creates the
' sample, skips to the first 0xFF byte, copies that many bytes and fires the sample, then skips
' CR/LF bytes and matches the boundary again. Any mismatch sets parseerror and abandons the rest
' of the chunk; startflag resets the machine.
Imports System.Threading
Imports atscommon
Imports atscomm
Imports atstiming

Public Class cPanasonicMJPEGParser
    Inherits cMJPEGParser

    Private Const MAXTEXTLENGTH = 12

    Private newsample As atscommon.cSample

    'header state machine variables
    Private headerlines() As String
    ''' <summary>
    ''' The ASCII bytes of each header segment, compared byte by byte against the stream.
    ''' </summary>
    Private headerbytes() As cBytes

    'parsing state machine variables
    Private headerindex As Integer
    ''' <summary>
    ''' Read states: 0 matches header text, 1 reads length digits, 2 copies JPEG bytes, 3 skips
    ''' CR/LF after a frame, and 4 scans forward to the first 0xFF byte.
    ''' </summary>
    Private readtype As Integer
    ''' <summary>
    ''' Bytes already consumed within the current state. It lets a header or payload that is split
    ''' across chunks resume where it stopped.
    ''' </summary>
    Private readoffset As Integer
    Private extractedtext As String
    ''' <summary>
    ''' Length of the current JPEG in bytes, as given by the Content-length header.
    ''' </summary>
    Private extractedvalue As Integer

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

        ReDim headerlines(0)
        ReDim headerbytes(0)

        ' Must match exactly, including case and the single spaces. The 56 bytes end right where
        ' the length digits begin.
        headerlines(0) = "--myboundary" & vbCrLf & "Content-type: image/jpeg" & vbCrLf & "Content-length: "
        headerbytes(0) = New cBytes
        headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
    End Sub

    ''' <summary>
    ''' compression and rotation only matter for the all-zero check, and the virtual port comes from
    ''' the field, not a parameter. For example, 640x480 at framerate 0 on virtualport 2 gives
    ''' "/cgi-bin/mjpeg?resolution=640x480&amp;ch=2".
    ''' </summary>
    Public Overrides Sub SetCustomVideoParamsEx(resolutionwidth As Integer, resolutionheight As Integer, framerate As Integer, compression As Integer, rotation As Integer)
        Dim resolutionparam As String
        Dim framerateparam As String
        Dim virtualportparam As String

        'main page
        If resolutionwidth = 0 And resolutionheight = 0 And framerate = 0 And compression = 0 And rotation = 0 And virtualport = 0 Then
            Me.page1 = "/cgi-bin/mjpeg"
            Exit Sub
        End If

        'param1 resolution
        'param2 framerate
        'param3 rotation
        'param4 virtualport
        resolutionparam = ""
        framerateparam = ""
        virtualportparam = ""

        ' Resolution is sent only when both width and height are positive.
        If resolutionwidth > 0 And resolutionheight > 0 Then resolutionparam = "resolution=" & cConvert.ToString(resolutionwidth) & "x" & cConvert.ToString(resolutionheight)
        If framerate > 0 Then framerateparam = "framerate=" & cConvert.ToString(framerate)
        If virtualport > 0 Then virtualportparam = "ch=" & cConvert.ToString(Me.virtualport)

        'build page
        Me.page1 = "/cgi-bin/mjpeg"
        ' The first parameter present takes "?", and each later one takes "&".
        If resolutionparam <> "" Then Me.page1 = Me.page1 & "?" & resolutionparam
        If framerateparam <> "" Then
            If resolutionparam <> "" Then
                Me.page1 = Me.page1 & "&" & framerateparam
            Else
                Me.page1 = Me.page1 & "?" & framerateparam
            End If
        End If
        If virtualportparam <> "" Then
            If resolutionparam <> "" Or framerateparam <> "" Then
                Me.page1 = Me.page1 & "&" & virtualportparam
            Else
                Me.page1 = Me.page1 & "?" & virtualportparam
            End If
        End If
    End Sub

    ''' <summary>
    ''' A chunk may end anywhere, even inside a header, the digits or the JPEG, so each state works
    ''' on whatever part is present and stores its progress. dataindex starts at 0 for every chunk.
    ''' </summary>
    Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim dataindex As Integer
        Dim len2 As Integer
        Dim tempchar As String
        Dim i As Integer
        Dim tempbyte As Byte

        ' A new connection restarts matching at the first byte of the boundary header.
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
                    ' Compares only the part of the header still expected that this chunk
                    ' contains. For example, a 20-byte first chunk matches header bytes 0 to 19,
                    ' and the next chunk resumes at byte 20.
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
                    If readoffset = headerbytes(headerindex).bytes.Length Then
                        If headerindex = 0 Then
                            readoffset = 0
                            readtype = 1
                        End If
                    End If
                ' readoffset counts characters including the CR. The 13th character must be CR, so
                ' at most 12 digits or spaces may come before it. For example, "12345" followed by
                ' CR gives 12345.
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

                            ' Accepts lengths from 1 to 20,971,520 bytes (2*1024*1024*10).
                            If extractedvalue < 1 Or extractedvalue > 2 * 1024 * 1024 * 10 Then
                                parseerror = True
                                Exit Sub
                            End If

                            ' The buffer is allocated here, at 28 + length bytes, before any JPEG
                            ' byte arrives.
                            createsample()

                            readoffset = 0
                            ' State 4 skips the LF after the CR and any other bytes, until the
                            ' 0xFF that starts the JPEG. That 0xFF is the first byte counted
                            ' toward the length.
                            readtype = 4
                            Exit For
                        Else
                            extractedtext = extractedtext & tempchar
                        End If
                    Next
                Case 2   'read data
                    len2 = extractedvalue - readoffset
                    If datasize - dataindex < len2 Then len2 = datasize - dataindex
                    ' JPEG bytes go after the 28-byte header, at the offset they hold within the
                    ' image.
                    Buffer.BlockCopy(data, dataindex, newsample.samplebuffer, readoffset + 28, len2)

                    readoffset = readoffset + len2
                    dataindex = dataindex + len2
                    If readoffset = extractedvalue Then
                        firesample(Me.deviceid, newsample)
                        readoffset = 0
                        ' State 3 consumes CR and LF bytes. The first other byte is left in place
                        ' as the start of the next boundary.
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
                            headerindex = 0 'read header without terminator
                            Exit For
                        End If

                        dataindex = dataindex + 1
                    Next
                ' Stops without consuming the 0xFF, so state 2 copies it as the first image byte.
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

            ' States 3 and 4 leave their loops without consuming the byte they stopped at, so the
            ' While repeats with the new state on that same byte. The While ends only when the
            ' chunk is used up.
            If dataindex = datasize Then Exit While
        End While
    End Sub

    ''' <summary>
    ''' Walks records that start at offset 2. Each record has a 2-byte type and a 2-byte length, and
    ''' the length covers the whole record because the offset advances by it. For a type 0x10
    ''' record, the text length is read from offset 8 inside the record and the text starts at
    ''' offset 20. Any nonzero text byte reports "1", and otherwise "0" is reported. Only the first
    ''' such record is used.
    ''' </summary>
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

            ' A length of zero or less would never advance the offset, and a record running past
            ' size cannot be read, so either one ends the walk.
            If len3 <= 0 OrElse commentoffset + len3 > size Then Exit While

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
    ''' Header layout: bytes 0-1 are 0xCC 0xCC, 2-3 are the short 1, 4-5 the device id, 6-13 the
    ''' absolute timestamp, 14-17 the total size, 18-25 the relative timestamp, and 26-27 stay zero.
    ''' For example, a 1000-byte JPEG gives size 1028. BitConverter writes in the machine's byte
    ''' order. The timestamps are taken when the length is read, not when the frame completes.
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

    Private Class cBytes
        Public bytes() As Byte
    End Class

End Class
