' Parses a multipart HTTP stream one chunk at a time, turning each part's trigger header into a
' metadata callback and skipping the JPEG body. motiondatacallback is a state machine whose state
' (readtype, headerindex, readoffset, extractedtext, extractedvalue) lives in fields, so a header,
' a value or an image may be split across any number of chunks. Each part is read in this order:
' the separator header, its content length, the trigger header and text, the bytes up to the
' image's first 0xFF, the image itself, and then the trailing CR/LF bytes before the next
' separator. Any mismatch sets parseerror and abandons the rest of the chunk.
Imports atscommon
Imports atscomm.mStrings

Public Class cIQeyeMotionParserCore4
    Inherits cMotionParserCore

    ''' <summary>
    ''' Holds one header's ASCII bytes; headerbytes keeps one holder per expected header.
    ''' </summary>
    Private Class cBytes
        Public bytes() As Byte
    End Class

    ''' <summary>
    ''' Longest accepted header value, so the CR that ends it must come by the thirteenth character
    ''' read; "motion 1", for example, has its CR as the ninth.
    ''' </summary>
    Private Const MAXTEXTLENGTH As Integer = 12
    ''' <summary>
    ''' Fixed text that comes before each value: index 0 precedes the content length and index 1
    ''' precedes the trigger text.
    ''' </summary>
    Private headerlines(1) As String
    Private headerbytes(1) As cBytes
    ''' <summary>
    ''' Selects which of the two headers is being matched, or whose value is being read.
    ''' </summary>
    Private headerindex As Integer
    ''' <summary>
    ''' Parser state: 0 matches a header, 1 reads a value up to CR, 2 skips the image, 3 skips
    ''' CR/LF, and 4 skips up to the first 0xFF.
    ''' </summary>
    Private readtype As Integer
    ''' <summary>
    ''' Bytes already consumed in the current state, so matching or skipping resumes at the right
    ''' place in the next chunk.
    ''' </summary>
    Private readoffset As Integer
    Private extractedtext As String
    ''' <summary>
    ''' Content length taken from the first header and used as the number of image bytes to skip.
    ''' </summary>
    Private extractedvalue As Integer

    ' ****************************************************************************
    ' Public methods
    ' ****************************************************************************
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)

        headerlines(0) = "--ImageSeparator" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: "
        headerbytes(0) = New cBytes
        ' Headers are compared as raw bytes, so their ASCII form is built once here rather than on
        ' every chunk.
        headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))

        ' Starts with CR LF because the CR that ends the content length is put back and matched as
        ' this header's first byte.
        headerlines(1) = vbCrLf & "Pragma: trigger="
        headerbytes(1) = New cBytes
        headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
    End Sub

    Public Overrides Sub SetMotionParameters()

        ' Takes no window parameters; it only sets the inherited Page1 to the motion push request.
        Page1 = "/now.jpg?snap=spush1&pragma=motion"
    End Sub

    ' ****************************************************************************
    ' Protected methods
    ' ****************************************************************************
    Protected Overrides Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim tempchar As String
        Dim pos As Integer
        Dim bytecount As Integer
        Dim tempmetadata As String
        Dim tempint As Integer
        Dim tempbyte As Byte

        ' startflag is raised outside this class. On the first chunk the state restarts at the
        ' separator header, and clearing the flag lets later chunks resume in the middle of a
        ' part.
        If startflag = True Then
            startflag = False
            headerindex = 0
            readtype = 0
            readoffset = 0
            extractedtext = ""
        End If

        pos = 0

        Do
            Select Case readtype
                ' Reading header
                Case 0
                    ' Compares only what remains of the header and what this chunk holds; a header
                    ' split across chunks continues from readoffset on the next call.
                    bytecount = headerbytes(headerindex).bytes.Length - readoffset
                    If datasize - pos < bytecount Then bytecount = datasize - pos
                    For tempint = 0 To bytecount - 1
                        If data(pos + tempint) <> headerbytes(headerindex).bytes(readoffset + tempint) Then
                            parseerror = True
                            Return
                        End If
                    Next
                    pos = pos + bytecount

                    readoffset = readoffset + bytecount
                    ' Both headers lead to state 1, which reads the value that follows them.
                    If readoffset = headerbytes(headerindex).bytes.Length Then
                        If headerindex = 0 Then
                            readoffset = 0
                            readtype = 1
                        End If
                        If headerindex = 1 Then
                            readoffset = 0
                            readtype = 1
                        End If
                    End If

                    ' Read meta-data until a return
                Case 1
                    bytecount = datasize - pos
                    For tempint = 0 To bytecount - 1
                        tempchar = Chr(data(pos))
                        readoffset = readoffset + 1
                        pos = pos + 1
                        ' readoffset counts the CR as well, so a thirteenth character that is not
                        ' CR means the value is longer than MAXTEXTLENGTH and is rejected.
                        If readoffset = MAXTEXTLENGTH + 1 Then
                            If tempchar <> vbCr Then
                                parseerror = True
                                Return
                            End If
                        End If
                        If tempchar = vbCr Then
                            If headerindex = 0 Then
                                If cCommon.ParseValue(extractedtext.Trim, extractedvalue) = False Then
                                    parseerror = True
                                    Return
                                End If
                                extractedtext = ""
                                ' Accepts lengths from 1 up to 20971520 bytes, which is 20 ×
                                ' 1048576.
                                If extractedvalue < 1 Or extractedvalue > 20971520 Then
                                    parseerror = True
                                    Return
                                End If
                                readoffset = 0
                                readtype = 0
                                headerindex = 1
                                ' Steps back one byte so the CR is read again as the first byte of
                                ' the second header, which begins with CR LF.
                                pos = pos - 1
                                Exit For
                            End If
                            If headerindex = 1 Then
                                ' Only "none" and "motion 1" are accepted, and they produce
                                ' metadata that differs in one field, "0" versus "1".
                                If extractedtext = "none" Then
                                    tempmetadata = AJoin(0, metadatamaincode, "1", "0", "1")
                                    metadatacallback(metadatacontextproperty, deviceid, tempmetadata)
                                ElseIf extractedtext = "motion 1" Then
                                    tempmetadata = AJoin(0, metadatamaincode, "1", "1", "1")
                                    metadatacallback(metadatacontextproperty, deviceid, tempmetadata)
                                Else
                                    parseerror = True
                                    Return
                                End If

                                extractedtext = ""
                                readoffset = 0
                                ' After the trigger line, any bytes before the image's first 0xFF
                                ' are skipped.
                                readtype = 4
                                Exit For
                            End If
                        Else
                            extractedtext = extractedtext + tempchar
                        End If
                    Next

                    ' Skip JFIF image
                Case 2
                    ' Skips at most the remaining content length; a body longer than this chunk
                    ' continues on the next call.
                    bytecount = extractedvalue - readoffset
                    If datasize - pos < bytecount Then bytecount = datasize - pos
                    readoffset = readoffset + bytecount
                    pos = pos + bytecount
                    If readoffset = extractedvalue Then
                        readoffset = 0
                        readtype = 3
                    End If

                    ' Skip CR LF
                Case 3
                    bytecount = datasize - pos
                    For tempint = 0 To bytecount - 1
                        tempbyte = data(pos)
                        ' The first byte that is neither LF nor CR is left unconsumed, so state 0
                        ' matches it as the start of the separator.
                        If tempbyte <> 10 And tempbyte <> 13 Then
                            readoffset = 0
                            readtype = 0
                            headerindex = 0
                            Exit For
                        End If
                        pos = pos + 1
                    Next

                    ' Read meta-data until a 0xff
                Case 4
                    bytecount = datasize - pos
                    For tempint = 0 To bytecount - 1
                        tempbyte = data(pos)
                        ' The 0xFF is not consumed, so the image skip in state 2 counts it as the
                        ' first of the extractedvalue bytes.
                        If tempbyte = &HFF Then
                            readoffset = 0
                            readtype = 2
                            Exit For
                        End If
                        pos = pos + 1
                    Next

            End Select
        Loop While pos <> datasize
    End Sub

End Class
