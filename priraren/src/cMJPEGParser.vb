' Base for parsers that receive an MJPEG stream through cHTTPParser and pass each frame to
' listeners. Stream bytes arriving in attachdatacallback go to mjpegdatacallback, which subclasses
' implement, and those subclasses call firesample once per frame. Before raising MediaSample,
' firesample can scan the frame's JPEG header for comment segments and pass each one to
' jpegcommentcallback. The scan uses nextmarker to walk from one marker segment to the next and
' stops at the first frame, scan, table or end marker.
Imports atscommon

Public MustInherit Class cMJPEGParser
    Inherits cHTTPParser

    Public Delegate Sub MediaSampleEventHandler( _
        ByVal deviceid As Short, _
        ByVal sample As cSample)

    Public Event MediaSample As MediaSampleEventHandler

    ''' <summary>
    ''' When True, firesample scans each frame for JPEG comments before raising the event.
    ''' </summary>
    Private parsecomment As Boolean
    Protected deviceid As Short
    Protected deviceport As Integer
    Protected virtualport As Integer
    Protected timer As atstiming.cTimer
    ''' <summary>
    ''' Cache size passed to cHTTPParser; motion cores pass a smaller 10240.
    ''' </summary>
    Private Const HTTPCACHESIZE As Integer = 40960

    ' ****************************************************************************
    ' Public
    ' ****************************************************************************
    Public MustOverride Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

    Public Sub New( _
                ByVal address As String, _
                ByVal username As String, _
                ByVal password As String, _
                ByVal timeout As Integer, _
                ByVal usessl As Integer, _
                ByVal deviceid As Short, _
                ByVal deviceport As Integer, _
                ByVal virtualport As Integer, _
                ByVal timer As atstiming.cTimer, _
                ByVal forcereconnect As Boolean, _
                ByVal parsecomment As Boolean)

        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, forcereconnect)

        Me.deviceid = deviceid
        Me.deviceport = deviceport
        Me.virtualport = virtualport
        Me.timer = timer
        Me.parsecomment = parsecomment
    End Sub

    ' ****************************************************************************
    ' Private
    ' ****************************************************************************
    Protected Overrides Sub attachdatacallback( _
        ByVal data() As Byte, _
        ByVal datasize As Integer)

        ' All stream data goes straight to the subclass's parser.
        mjpegdatacallback(data, datasize)
    End Sub

    ''' <summary>
    ''' Command responses are ignored here.
    ''' </summary>
    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    ' ****************************************************************************
    ' Protected
    ' ****************************************************************************
    Protected Sub firesample( _
            ByVal deviceid As Short, _
            ByVal sample As atscommon.cSample)

        ' The scan requires the JPEG start-of-image marker 28 bytes into samplebuffer. Its return
        ' value is discarded, so only the callbacks it makes have any effect.
        If parsecomment = True Then
            parsejpegcomment(sample.samplebuffer, 28, sample.size)
        End If
        RaiseEvent MediaSample(deviceid, sample)
    End Sub

    Protected MustOverride Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    ''' <summary>
    ''' Override this to receive each comment segment; the bytes include the segment's two-byte
    ''' length field, and size equals that length.
    ''' </summary>
    Protected Overridable Sub jpegcommentcallback(ByVal comment() As Byte, ByVal size As Integer)
    End Sub


#Region "JPEG comment parsing"
    ''' <summary>
    ''' JPEG marker codes, each of which follows a 0xFF byte.
    ''' </summary>
    Private Const M_SOF0 As Byte = &HC0
    Private Const M_SOF1 As Byte = &HC1
    Private Const M_SOF2 As Byte = &HC2
    Private Const M_SOF3 As Byte = &HC3
    Private Const M_SOF5 As Byte = &HC5
    Private Const M_SOF6 As Byte = &HC6
    Private Const M_SOF7 As Byte = &HC7
    Private Const M_SOF9 As Byte = &HC9
    Private Const M_SOF10 As Byte = &HCA
    Private Const M_SOF11 As Byte = &HCB
    Private Const M_SOF13 As Byte = &HCD
    Private Const M_SOF14 As Byte = &HCE
    Private Const M_SOF15 As Byte = &HCF
    Private Const M_SOI As Byte = &HD8
    Private Const M_EOI As Byte = &HD9
    Private Const M_SOS As Byte = &HDA
    Private Const M_DQT As Byte = &HDB
    Private Const M_COM As Byte = &HFE

    ''' <summary>
    ''' Returns the last comment copied, or Nothing if none was found or the data at offset does not
    ''' start with FF D8.
    ''' </summary>
    Private Function parsejpegcomment(ByVal data() As Byte, _
            ByVal offset As Integer, _
            ByVal size As Integer) As Byte()
        Dim tempoffset As Integer
        Dim len As Integer
        Dim b As Byte
        Dim skipzeroch As Boolean
        Dim comments() As Byte

        tempoffset = offset
        skipzeroch = False
        comments = Nothing
        If data(tempoffset) <> &HFF Or data(tempoffset + 1) <> M_SOI Then
            Return Nothing
        End If

        tempoffset = tempoffset + 2
        Do
            ' The first call skips no segment, because SOI has no length field; later calls first
            ' jump over the segment just found. nextmarker returns 0 if its byte scan reaches 512
            ' bytes past offset.
            b = nextmarker(data, tempoffset, size, skipzeroch, offset + 512)
            skipzeroch = True

            Select Case b
                ' Stops at the first frame header, scan, quantization table or end marker, or when
                ' nextmarker returns 0 for failure. Other markers, such as APPn, fall through and
                ' are skipped by length on the next call.
                Case M_SOS, &H0, M_SOF0, M_SOF1, M_SOF2, M_SOF3, M_SOF5, M_SOF6, M_SOF7, M_SOF9, M_SOF10, M_SOF11, M_SOF13, M_SOF14, M_SOF15, M_EOI, M_DQT
                    Exit Do

                Case M_COM
                    If tempoffset + 2 <= size Then
                        ' Big-endian length that counts its own two bytes; for example, FF FE 00
                        ' 05 61 62 63 gives len 5 and a copy of 00 05 61 62 63.
                        len = (CInt(data(tempoffset)) << 8) + data(tempoffset + 1)
                        If len < 2 Or tempoffset + len > size Then
                            ' A bad length is left for the next nextmarker call, which rereads it,
                            ' returns 0 and so ends the loop.
                            Continue Do
                        End If

                        ReDim comments(len - 1)
                        Buffer.BlockCopy(data, tempoffset, comments, 0, len)
                        jpegcommentcallback(comments, len)
                    End If
            End Select
        Loop
        Return comments
    End Function

    ''' <summary>
    ''' Returns the next marker code and leaves offset just after it, at the segment's length field.
    ''' Returns 0 when the data runs out, a skipped length is invalid, or the scan reaches
    ''' maxoffset.
    ''' </summary>
    Private Function nextmarker(ByVal data() As Byte, ByRef offset As Integer, ByVal size As Integer, ByVal skipsegment As Boolean, ByVal maxoffset As Integer) As Byte
        Dim b As Byte
        Dim len As Integer

        If offset + 2 > size Then
            Return &H0
        End If

        ' Skip current marker segment
        If skipsegment = True Then
            len = (CInt(data(offset)) << 8) + data(offset + 1)
            If len < 2 Then
                Return &H0
            End If
            If offset + len > size Then
                Return &H0
            End If
            offset = offset + len
        End If

        ' Scans forward to the next 0xFF.
        Do
            b = data(offset)
            offset = offset + 1
            If offset = maxoffset Then
                Return &H0
            End If
        Loop Until b = &HFF Or offset = size

        If offset = size Then
            Return &H0
        End If
        ' Skips fill bytes: repeated 0xFF bytes may precede a marker, so the marker is the first
        ' byte after them that is not 0xFF.
        Do
            b = data(offset)
            offset = offset + 1
            If offset = maxoffset Then
                Return &H0
            End If
        Loop Until b <> &HFF Or offset = size

        If offset = size And b = &HFF Then
            Return &H0
        End If

        Return b
    End Function
#End Region

End Class
