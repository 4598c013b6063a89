' Turns an IQeye motion-data stream into metadata sentences. motiondatacallback appends each chunk
' to motionstreamcache and splits the cache on the boundary marker. In each complete block, every
' line starting with window= gives window, level and threshold values. Text after the last
' boundary stays cached for the next chunk. Sentences found in one chunk are joined and sent in a
' single metadatacallback call.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading
Imports atscomm
Imports atscommon.cCommon


Public Class cIQeyeMotionParserCore
    Inherits cMotionParserCore

    ''' <summary>
    ''' If the cache grows beyond 204800 characters with no boundary, it is discarded before the
    ''' next chunk is appended.
    ''' </summary>
    Private Const MAXLIMIT As Integer = 1024 * 200
    Private Const CMDGETMOTIONDATA As String = "/now.motiondata"
    Private Const BOUNDARY As String = "--iqeyemd"

    Private motionstreamcache As String
    ''' <summary>
    ''' The characters that end a window= entry.
    ''' </summary>
    Private liners() As Char = {ControlChars.Lf, ControlChars.Cr}

    Public Sub New(address As String, username As String, password As String, _
                   timeout As Integer, usessl As Integer, deviceid As Short, deviceport As Integer _
                   )

        MyBase.New(address, username, password, _
                   timeout, usessl, deviceid, deviceport _
                   )

        motionstreamcache = ""
    End Sub

    Public Overrides Sub SetMotionParameters()
        page1 = CMDGETMOTIONDATA
    End Sub

    Protected Overrides Sub motiondatacallback(data() As Byte, datasize As Integer)
        Dim motionstream As String, block As String, mdpos As Integer, lpos As Integer, sections As String
        Dim window1 As String, level As String, threshold As String, metablock As String, line2 As String
        Dim started As Integer, ended As Integer, parsed As Short
        Dim metasentences As New List(Of String)(4)

        motionstream = Encoding.ASCII.GetString(data, 0, datasize)

        If startflag = True Then
            startflag = False
            motionstreamcache = ""
        End If
        If motionstreamcache.Length > MAXLIMIT Then motionstreamcache = ""
        motionstreamcache = motionstreamcache & motionstream

        started = 0
        mdpos = motionstreamcache.IndexOf(BOUNDARY, started)
        Do While mdpos >= 0
            ' Text before the first boundary is parsed as a block too. An empty block, from
            ' adjacent boundaries or a leading boundary, is skipped.
            block = motionstreamcache.Substring(started, mdpos - started)
            If block.Length = 0 Then GoTo skipone
            ended = 0
            Do
                lpos = block.IndexOf("window=", ended)
                If lpos < 0 Then Exit Do
                ' An entry with no line end yet stops parsing of this block.
                ended = block.IndexOfAny(liners, lpos)
                If ended < 0 Then Exit Do
                sections = block.Substring(lpos, ended - lpos)
                window1 = separatekey(sections, "window")
                level = separatekey(sections, "level")
                threshold = separatekey(sections, "threshold")
                ' Each value must parse as a Short, and the first failure ends the block. The
                ' parsed number is discarded and the original text is sent.
                If ParseValue(window1, parsed) = False Then Exit Do
                If ParseValue(level, parsed) = False Then Exit Do
                If ParseValue(threshold, parsed) = False Then Exit Do
                line2 = AJoin(0, metadatamaincode, window1, level, threshold)
                metasentences.Add(line2)
            Loop

skipone:
            started = mdpos + BOUNDARY.Length
            mdpos = motionstreamcache.IndexOf(BOUNDARY, started)
        Loop
        ' Keeps only the text after the last boundary, which may hold a partial block.
        motionstreamcache = motionstreamcache.Substring(started)

        If metasentences.Count > 0 Then
            metablock = AJoin(1, metasentences.ToArray)
            metadatacallback(metadatacontextproperty, deviceid, metablock)
        End If
    End Sub

    ''' <summary>
    ''' Returns the text after "key=" up to the next ';' or the end of the string, so
    ''' "window=2;level=15;threshold=10" with key "level" gives "15". A missing key or empty value
    ''' gives "".
    ''' </summary>
    Private Function separatekey(s As String, key As String) As String
        Dim pos As Integer, pos2 As Integer

        pos = s.IndexOf(key & "=")
        If pos = -1 Then Return ""
        pos += key.Length + 1
        If pos = s.Length Then Return ""
        pos2 = s.IndexOf(";"c, pos)
        If pos2 = -1 Then pos2 = s.Length
        Return s.Substring(pos, pos2 - pos)
    End Function
End Class
