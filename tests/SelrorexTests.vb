Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports atscommon
Imports atstiming
Imports selrorex
Imports Xunit

''' <summary>
''' Runs with no other class beside it: its RTSP session waits on pool threads (socket callbacks,
''' the reorder timer), which other classes' blocked threads can hold for seconds under Mono.
''' </summary>
<CollectionDefinition("alone", DisableParallelization:=True)>
Public Class AloneCollection
End Class

<Collection("alone")>
Public Class SelrorexTests

    ' SPS (High 4:4:4, 1920x1080 coded as 1088 lines and cropped, with an emulation prevention
    ' byte) and PPS of an encoded stream.
    Private Const SPSTEXT As String = "Z/QAKJGbKA8ARPxOAiAAAAMAIAAABkHjBjLA"
    Private Const PPSTEXT As String = "aOvjxEhE"

    Private Shared Function annexb(ParamArray units As Byte()()) As Byte()
        Return units.SelectMany(Function(u) New Byte() {0, 0, 1}.Concat(u)).ToArray()
    End Function

    Private Shared Function rtp(payloadtype As Integer, sequence As Integer, timestamp As UInteger, marker As Boolean, ParamArray payload As Byte()) As Byte()
        Dim header As Byte() = {&H80, CByte(payloadtype Or If(marker, &H80, 0)), CByte(sequence >> 8), CByte(sequence And 255),
            CByte(timestamp >> 24), CByte((timestamp >> 16) And 255), CByte((timestamp >> 8) And 255), CByte(timestamp And 255), 1, 2, 3, 4}
        Return header.Concat(payload).ToArray()
    End Function

    ''' <summary>
    ''' Feeds the packets to a receiver and collects its samples. Packets go out after the reorder
    ''' delay, at the next packet even if that one is refused (here: too short).
    ''' </summary>
    Private Shared Function receive(receiver As cRTPReceiver, ParamArray packets As Byte()()) As List(Of cSample)
        Dim samples As New List(Of cSample)
        AddHandler receiver.MediaSample, Sub(sample, state) samples.Add(sample)
        For Each packet In packets
            receiver.PassPacket(packet, packet.Length)
        Next
        Thread.Sleep(100)
        receiver.PassPacket({}, 0)
        receiver.Close()
        Return samples
    End Function

    Private Shared Function payload(sample As cSample) As Byte()
        Return sample.samplebuffer.Skip(28).Take(sample.size - 28).ToArray()
    End Function

    <Fact>
    Public Sub H264PacketsBecomeSamplesWithKeyFrames()
        Dim sps As Byte() = Convert.FromBase64String(SPSTEXT), pps As Byte() = Convert.FromBase64String(PPSTEXT)
        Dim config As Byte() = annexb(sps, pps)
        Dim idr As Byte() = {&H65, &H88, 1, 2, 3, 4, 5, 6}
        Dim stapa As Byte() = New Byte() {24, 0, CByte(sps.Length)}.Concat(sps).Concat(New Byte() {0, CByte(pps.Length)}).Concat(pps).ToArray()
        Dim receiver As New cVideoH264Receiver(New cRTSPState(4096), "", RTPTransport.tcp, New cTimer, 0, 96, config, config.Length, 1920, 1080, 1, False, 0)
        Dim samples = receive(receiver,
            rtp(96, 1, 1000, False, stapa),
            rtp(96, 2, 1000, False, &H7C, &H85, &H88, 1, 2),
            rtp(96, 3, 1000, False, &H7C, &H5, 3, 4),
            rtp(96, 4, 1000, True, &H7C, &H45, 5, 6),
            rtp(96, 5, 4000, True, &H41, &HC0, 9),
            rtp(96, 6, 7000, False, &H7C, &H81, &HC0, 1),
            rtp(96, 8, 7000, True, &H7C, &H41, 2))
        ' The IDR picture carries the SDP parameter sets, then the in-band ones, then the slice;
        ' the P slice stands alone; the fragmented unit with a lost packet is dropped.
        Assert.Equal(2, samples.Count)
        Assert.Equal(CShort(VideoSubTypeEnum.H264I), samples(0).mediasubtype)
        Assert.True(samples(0).specialvideokeyframe)
        Assert.Equal(config.Concat(config).Concat(annexb(idr)).ToArray(), payload(samples(0)))
        Assert.Equal(CShort(VideoSubTypeEnum.H264P), samples(1).mediasubtype)
        Assert.False(samples(1).specialvideokeyframe)
        Assert.Equal(annexb(New Byte() {&H41, &HC0, 9}), payload(samples(1)))
    End Sub

    <Fact>
    Public Sub JpegFragmentsBecomeADecodableJpeg()
        ' Type 1 (4:2:0), Q 50, 16x16: one MCU whose six blocks are DC 0 and end of block.
        Dim receiver As New cVideoJPEGReceiver(New cRTSPState(4096), "", RTPTransport.tcp, New cTimer, 0, 0)
        Dim samples = receive(receiver, rtp(26, 1, 500, False, 0, 0, 0, 0, 1, 50, 2, 2, &H28, &HA2), rtp(26, 2, 500, True, 0, 0, 0, 2, 1, 50, 2, 2, &H8A, 0))
        Assert.Single(samples)
        Assert.True(samples(0).specialvideokeyframe)
        Using image As New Drawing.Bitmap(New MemoryStream(payload(samples(0))))
            Assert.Equal(16, image.Width)
            Assert.InRange(image.GetPixel(8, 8).G, 120, 136)
        End Using
    End Sub

    <Fact>
    Public Sub SpsGivesWidthAndHeight()
        Dim width, height As Integer
        Dim config As Byte() = annexb(Convert.FromBase64String(SPSTEXT), Convert.FromBase64String(PPSTEXT))
        Assert.Equal(0, New atsdmoh264Lib.h264decoder().ParseSize(config, config.Length, width, height))
        Assert.Equal({1920, 1080}, {width, height})
        Assert.Equal(-1, New atsdmoh264Lib.h264decoder().ParseSize(config, 3, width, height))
    End Sub

    ''' <summary>
    ''' A scripted RTSP camera: answers OPTIONS, DESCRIBE (the first with a 401 that has a body),
    ''' SETUP (TCP interleaved) and PLAY, then sends one IDR slice on channel 0. The parser is made
    ''' as the service makes it, with an HTTPS port set on the device, which must not matter without
    ''' HTTP tunnelling.
    ''' </summary>
    <Fact>
    Public Sub RtspSessionDeliversSamples()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim methods As New List(Of String)
        ' The peer has a thread of its own: the parser's callbacks and timer need the pool's.
        Dim peer As New Thread(
            Sub()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                    Dim sdp As String = "v=0" & vbCrLf & "o=- 1 1 IN IP4 127.0.0.1" & vbCrLf & "s=test" & vbCrLf & "t=0 0" & vbCrLf & "m=video 0 RTP/AVP 96" & vbCrLf &
                        "a=rtpmap:96 H264/90000" & vbCrLf & "a=fmtp:96 packetization-mode=1;sprop-parameter-sets=" & SPSTEXT & "," & PPSTEXT & vbCrLf & "a=control:track1" & vbCrLf
                    Do
                        Dim request As New StringBuilder
                        Do Until request.ToString().EndsWith(vbCrLf & vbCrLf)
                            Dim value As Integer = stream.ReadByte()
                            If value < 0 Then Return
                            If value = AscW("$"c) AndAlso request.Length = 0 Then
                                Dim frame(2) As Byte
                                stream.Read(frame, 0, 3)
                                stream.Read(New Byte(CInt(frame(1)) << 8 Or frame(2)) {}, 0, CInt(frame(1)) << 8 Or frame(2))
                            Else
                                request.Append(ChrW(value))
                            End If
                        Loop
                        Dim method As String = request.ToString().Split(" "c)(0)
                        Dim cseq As String = request.ToString().Split({"CSeq: "}, StringSplitOptions.None)(1).Split(ChrW(13))(0)
                        methods.Add(method)
                        Dim reply As String = "RTSP/1.0 200 OK" & vbCrLf & "CSeq: " & cseq & vbCrLf
                        Select Case method
                            Case "DESCRIBE" : reply &= "Content-Type: application/sdp" & vbCrLf & "Content-Length: " & sdp.Length & vbCrLf & vbCrLf & sdp
                            Case "SETUP" : reply &= "Session: 4711" & vbCrLf & "Transport: RTP/AVP/TCP;unicast;interleaved=0-1" & vbCrLf & vbCrLf
                            Case Else : reply &= "Session: 4711" & vbCrLf & vbCrLf
                        End Select
                        If method = "DESCRIBE" AndAlso Not request.ToString().Contains("Authorization: Basic") Then
                            reply = "RTSP/1.0 401 Unauthorized" & vbCrLf & "CSeq: " & cseq & vbCrLf & "WWW-Authenticate: Basic realm=""cam""" & vbCrLf & "Content-Length: 12" & vbCrLf & vbCrLf & "Unauthorized"
                        End If
                        Dim bytes As Byte() = Encoding.ASCII.GetBytes(reply)
                        If method = "PLAY" Then
                            Dim packet As Byte() = rtp(96, 1, 9000, True, &H65, &H88, 7)
                            bytes = bytes.Concat(New Byte() {36, 0, 0, CByte(packet.Length)}).Concat(packet).ToArray()
                        End If
                        stream.Write(bytes, 0, bytes.Length)
                    Loop
                End Using
            End Sub)
        peer.IsBackground = True
        peer.Start()
        Dim parser As New cRTSPParser(1, 1, 3, "rtsp://127.0.0.1:" & port & "/axis-media/media.amp", 554, "root", "pass", RTPTransport.tcp, 22208, False, New cTimer, False, 80, 443, "", "", False, False)
        Dim received As cSample = Nothing
        Dim arrived As New ManualResetEvent(False)
        AddHandler parser.MediaSample, Sub(deviceid, sample)
                                           received = sample
                                           arrived.Set()
                                       End Sub
        parser.Attach()
        Dim ok As Boolean = arrived.WaitOne(10000)
        parser.Detach(True)
        listener.Stop()
        Assert.True(ok, String.Join(",", methods))
        Assert.Equal({"OPTIONS", "DESCRIBE", "DESCRIBE", "SETUP", "PLAY"}, methods.Take(5))
        Assert.Equal(3S, received.deviceid)
        Assert.True(received.specialvideokeyframe)
    End Sub

End Class
