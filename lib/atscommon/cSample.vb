''' <summary>
''' A media sample: a 28-byte header followed by the payload, both in samplebuffer.
''' Header, values in host byte order (BitConverter):
''' 0-1 start code &amp;HCC &amp;HCC (byte 1 is &amp;HCD when the payload is encrypted);
''' 2-3 Int16 type = mediatype * 256 + mediasubtype (1 for JPEG video, 256 + n for audio subtype n);
''' 4-5 Int16 device id; 6-13 Int64 absolute timestamp (UTC file time);
''' 14-17 Int32 size including the header; 18-25 Int64 relative timestamp; 26-27 Int16 source id.
''' </summary>
Public Class cSample
    Public Const HEADERSIZE As Integer = 28

    Public deviceid As Short
    Public mediatype As Short
    Public mediasubtype As Short
    Public size As Integer
    Public specialdatasize As Integer
    Public absolutetimestamp As Long
    Public relativetimestamp As Long
    Public specialvideokeyframe As Boolean
    Public specialignoreframerate As Boolean
    Public eventrunning As Boolean
    Public eventsourceidlist As List(Of Integer)
    Public eventrecorderidlist As List(Of Long)
    Public eventdatalist As List(Of String)
    Public samplebuffer As Byte()

    ''' <summary>
    ''' Copies every field. The buffer is shared unless copybuffer is True; the event lists are
    ''' copied so that later changes of the source do not reach the copy.
    ''' </summary>
    Public Shared Function FromSample(ByVal sample As cSample, Optional ByVal copybuffer As Boolean = False) As cSample
        Dim result As cSample = DirectCast(sample.MemberwiseClone(), cSample)
        If sample.eventsourceidlist IsNot Nothing Then result.eventsourceidlist = New List(Of Integer)(sample.eventsourceidlist)
        If sample.eventrecorderidlist IsNot Nothing Then result.eventrecorderidlist = New List(Of Long)(sample.eventrecorderidlist)
        If sample.eventdatalist IsNot Nothing Then result.eventdatalist = New List(Of String)(sample.eventdatalist)
        If copybuffer AndAlso sample.samplebuffer IsNot Nothing Then result.samplebuffer = DirectCast(sample.samplebuffer.Clone(), Byte())
        Return result
    End Function

    ''' <summary>
    ''' Parses the header at offset. Nothing when the start code or the size is not valid. With
    ''' allocate, samplebuffer gets specialdatasize bytes holding a copy of the header.
    ''' </summary>
    Public Shared Function FromHeader(ByVal header As Byte(), ByVal allocate As Boolean, ByVal offset As Integer) As cSample
        If header Is Nothing OrElse offset < 0 OrElse header.Length - offset < HEADERSIZE Then Return Nothing
        If header(offset) <> &HCC OrElse (header(offset + 1) <> &HCC AndAlso header(offset + 1) <> &HCD) Then Return Nothing
        Dim result As New cSample
        Dim type As Integer = BitConverter.ToUInt16(header, offset + 2)
        result.mediatype = CShort(type >> 8)
        result.mediasubtype = CShort(type And &HFF)
        If result.mediatype > 1 Then Return Nothing
        result.deviceid = BitConverter.ToInt16(header, offset + 4)
        result.absolutetimestamp = BitConverter.ToInt64(header, offset + 6)
        result.size = BitConverter.ToInt32(header, offset + 14)
        result.relativetimestamp = BitConverter.ToInt64(header, offset + 18)
        If result.size < HEADERSIZE Then Return Nothing
        result.specialdatasize = result.size
        result.specialvideokeyframe = result.mediatype = 0 AndAlso cCommon.IsKeyFrame(CType(result.mediasubtype, VideoSubTypeEnum))
        If allocate Then
            result.samplebuffer = New Byte(result.size - 1) {}
            Buffer.BlockCopy(header, offset, result.samplebuffer, 0, HEADERSIZE)
        End If
        Return result
    End Function

    ''' <summary>An empty sample that marks the end of a stream.</summary>
    Public Shared Function Zero() As cSample
        Dim result As New cSample
        result.samplebuffer = New Byte() {}
        Return result
    End Function
End Class
