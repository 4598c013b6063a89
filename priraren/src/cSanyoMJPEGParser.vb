' Reads a multipart JPEG server-push stream after the same cookie handshake as the audio parser.
' The first page only yields a NOBSESS cookie in onresponseheaders, and the first data callback
' reconnects with it. mjpegdatacallback then runs a state machine over arbitrary chunks. It
' matches the fixed text up to "Content-Length: ", reads the decimal length up to CR, matches the
' blank line, copies the JPEG body, and skips CR and LF before the next boundary. createsample
' sizes each frame as a 28-byte prefix plus the body and fills the prefix, and firesample passes
' the finished frame on.
Imports atscommon
Imports atscomm
Imports atstiming

Public Class cSanyoMJPEGParser
    Inherits cMJPEGParser

    '/****************************************************************************
    '*
    '*       definitions
    '*
    '****************************************************************************

    Private Const MAXTEXTLENGTH As Integer = 12

    '/****************************************************************************
    '*
    '*       member variables
    '*
    '****************************************************************************

    '/* Reading */
    Private newsample As cSample

    ''' <summary>
    ''' headerlines(0) runs from the boundary to "Content-Length: " and headerlines(1) is the blank
    ''' line after the length; headerbytes hold their ASCII bytes for byte-by-byte matching.
    ''' </summary>
    Private headerlines() As String
    Private headerbytes() As cBytes
    Private headerindex As Integer


    ''' <summary>
    ''' readtype 0 matches headerbytes(headerindex), 1 reads the length digits, 2 copies the body
    ''' and 3 skips CR and LF after it.
    ''' </summary>
    Private readtype As Integer
    Private readoffset As Integer


    ''' <summary>
    ''' extractedtext collects length digits across chunks; extractedvalue is the parsed body length
    ''' used by createsample and the body copy.
    ''' </summary>
    Private extractedtext As String
    Private extractedvalue As Integer


    Private nobsessvalue As String

    '/****************************************************************************
    '*
    '*       constructor
    '*
    '****************************************************************************

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer, ByVal virtualport As Integer, ByVal timer As cTimer)
        '/* set internal parameters */
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, virtualport, timer, True, False)


        '/* define headers */
        ReDim headerlines(1)
        ReDim headerbytes(1)


        ' Matched byte for byte, so a different boundary name, header order or spelling ends the
        ' stream with parseerror.
        headerlines(0) = "--myboundary" & Chr(13) & Chr(10) & "Content-Type: image/jpeg" & Chr(13) & Chr(10) & "Content-Length: "
        headerbytes(0) = New cBytes
        headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))

        headerlines(1) = Chr(13) & Chr(10) & Chr(13) & Chr(10)
        headerbytes(1) = New cBytes
        headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
    End Sub


    '/****************************************************************************
    '*
    '*       virtual methods
    '*
    '****************************************************************************

    Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)
        '/* select page */
        page1 = "/index.html"
        ' framerate is appended only when positive; 0 or less leaves the page without a framerate
        ' parameter.
        page2 = "/liveimg.cgi?serverpush=1"


        '/* set framerate */
        If framerate > 0 Then
            Dim attachmentstring As String = "&framerate=" & cConvert.ToString(framerate)
            page2 = page2 & attachmentstring
        End If
    End Sub


    Protected Overrides Sub onresponseheaders(ByVal response As System.Net.HttpWebResponse)
        '/* process headers only on initialization */
        If pagestatus > 0 Then Return


        '/* get cookie */
        nobsessvalue = String.Empty


        Dim setcookie As String
        Try
            setcookie = response.Headers("Set-Cookie")

        Catch ex As Exception
            Return
        End Try

        If setcookie Is Nothing Then Return
        setcookie = setcookie.Trim


        If setcookie.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
            '/* extract from value */
            Dim semiindex As Integer = setcookie.IndexOf(";"c)
            If semiindex = -1 Then Return


            '/* extract cookie value */
            setcookie = setcookie.Substring(8, semiindex - 8)
            setcookie = setcookie.Trim
            If setcookie = String.Empty Then Return


            nobsessvalue = setcookie
        End If
    End Sub


    Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim index As Integer
        Dim bytestoprocess As Integer
        Dim onebyte As String

        ' Same two-step start as the audio parser: cookie page data is dropped, and a captured
        ' cookie triggers the reconnect with pagestatus 1.
        If pagestatus = 0 Then
            '/* init */
            Dim customheaders As New Net.WebHeaderCollection


            If nobsessvalue <> String.Empty Then
                customheaders.Add(Net.HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";")
                pagestatus = 1
                internalreconnect(customheaders)
            End If
        Else
            '/* read */
            If startflag Then
                startflag = False
                headerindex = 0
                readtype = 0
                readoffset = 0
                extractedtext = String.Empty
            End If


            Do
                Select Case readtype
                    Case 0
                        ' A template split across chunks continues where it stopped because
                        ' readoffset keeps the count already matched.
                        bytestoprocess = headerbytes(headerindex).bytes.Length - readoffset
                        If (datasize - index) < bytestoprocess Then bytestoprocess = (datasize - index)

                        For cnt As Integer = 0 To bytestoprocess - 1
                            If data(index + cnt) <> headerbytes(headerindex).bytes(readoffset + cnt) Then
                                parseerror = True
                                Return
                            End If
                        Next cnt

                        index = index + bytestoprocess
                        readoffset = readoffset + bytestoprocess
                        ' After template 0 the length digits follow; after template 1 the JPEG
                        ' body.
                        If readoffset = headerbytes(headerindex).bytes.Length Then
                            If headerindex = 0 Then
                                readoffset = 0
                                readtype = 1
                            End If

                            If headerindex = 1 Then
                                readoffset = 0
                                readtype = 2
                            End If
                        End If


                    Case 1
                        bytestoprocess = datasize - index


                        For cnt As Integer = 0 To bytestoprocess - 1
                            onebyte = Chr(data(index))


                            '/* increase offset */
                            readoffset = readoffset + 1
                            index = index + 1


                            ' readoffset counts characters including the CR, so the 13th must be
                            ' CR and the length text can hold at most 12 characters.
                            If readoffset = 13 Then
                                If onebyte <> Chr(13) Then
                                    parseerror = True
                                    Return
                                End If
                            End If


                            If onebyte = Chr(13) Then
                                '/* process extracted text */
                                If Not cCommon.ParseValue(extractedtext.Trim, extractedvalue) Then
                                    parseerror = True
                                    Return
                                End If
                                ' Accepted lengths run from 1 to 2*1024*1024*10 = 20971520 bytes;
                                ' a length text of "48213" gives 48213.
                                extractedtext = String.Empty


                                '/* Validate extractedvalue */
                                If extractedvalue < 1 Or extractedvalue > 2 * 1024 * 1024 * 10 Then
                                    parseerror = True
                                    Return
                                End If


                                createsample()
                                readoffset = 0
                                readtype = 0
                                ' Stepping index back returns the CR to the stream so template 1
                                ' is matched from its first byte, and keeps the loop running when
                                ' the CR was the last byte of the chunk.
                                headerindex = 1

                                '/* decrease the index */
                                index = index - 1


                                '/* force exit */
                                Exit For
                            End If


                            '/* append text */
                            extractedtext = extractedtext & onebyte
                        Next cnt

                    Case 2
                        ' The body goes after the 28-byte prefix that createsample filled.
                        bytestoprocess = extractedvalue - readoffset
                        If (datasize - index) < bytestoprocess Then bytestoprocess = (datasize - index)
                        Buffer.BlockCopy(data, index, newsample.samplebuffer, readoffset + 28, bytestoprocess)
                        readoffset = readoffset + bytestoprocess
                        index = index + bytestoprocess


                        ' Once a full frame is fired, the line breaks that trail it are skipped.
                        If readoffset = extractedvalue Then
                            firesample(deviceid, newsample)
                            readoffset = 0
                            readtype = 3
                        End If


                    Case 3
                        bytestoprocess = datasize - index

                        ' The first byte that is neither LF nor CR starts the next boundary match
                        ' without being consumed.
                        For cnt As Integer = 0 To bytestoprocess - 1
                            '/* extract one byte at a time */
                            Dim onebytevalue As Byte = data(index)

                            '/* parse character */
                            If (onebytevalue <> 10) And (onebytevalue <> 13) Then
                                readoffset = 0
                                readtype = 0
                                headerindex = 0

                                '/* force exit */
                                Exit For
                            End If

                            '/* increase index */
                            index = index + 1
                        Next cnt
                End Select
            Loop While index <> datasize
        End If
    End Sub


    '/****************************************************************************
    '*
    '*       private methods
    '*
    '****************************************************************************

    Private Sub createsample()
        ' Each frame gets a buffer of 28 prefix bytes plus the body, so a 48213-byte JPEG gives
        ' size 48241; the prefix holds two 204 bytes at 0-1, short 1 at 2-3, device id at 4-5,
        ' absolute timestamp at 6-13, size at 14-17 and relative timestamp at 18-25, leaving 26-27
        ' zero.
        newsample = New cSample
        newsample.deviceid = deviceid
        newsample.absolutetimestamp = timer.GetAbsoluteTimeStamp
        newsample.relativetimestamp = timer.GetRelativeTimeStamp
        newsample.size = 28 + extractedvalue
        newsample.mediatype = MediaTypeEnum.Video
        newsample.mediasubtype = VideoSubTypeEnum.Jpeg
        newsample.specialdatasize = newsample.size
        newsample.specialvideokeyframe = True
        ReDim newsample.samplebuffer(newsample.size - 1)


        '/* header */

        With newsample
            .samplebuffer(0) = 204
            .samplebuffer(1) = 204


            Dim shortvalue As Short = 1
            Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 2, 2)


            shortvalue = .deviceid
            Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 4, 2)


            Dim lngvalue As Long = .absolutetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(lngvalue), 0, .samplebuffer, 6, 8)


            Dim intvalue As Integer = .size
            Buffer.BlockCopy(BitConverter.GetBytes(intvalue), 0, .samplebuffer, 14, 4)


            lngvalue = .relativetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(lngvalue), 0, .samplebuffer, 18, 8)
        End With
    End Sub


    '****************************************************************************
    '*
    '*       member classes
    '*
    '****************************************************************************

    Private Class cBytes
        Public bytes() As Byte
    End Class

End Class
