Imports System.Drawing
Imports System.Net
Imports atsdecode
Imports atsupdate
Imports atsva
Imports atsvbpower
Imports Xunit

Public Class AtsMediaTests

    ' One 64 x 48 H.264 picture (Annex B: SPS, PPS, IDR slice).
    Private Const H264PICTURE As String = "AAAAAWdCwAraEewEQAAAAwBAAAAMg8SJqAAAAAFozg/IAAABZYiEOhGKAAIPscAAQVo4AAgRycnJ111111114A=="

    ''' <summary>A sample as the parsers hand it on: a 28-byte header, then the payload.</summary>
    Private Shared Function sample(ByVal payload() As Byte) As Byte()
        ' Only the payload is copied; the 28 header bytes stay zero, and the decoders are told to
        ' start at offset 28.
        Dim data(27 + payload.Length) As Byte
        Buffer.BlockCopy(payload, 0, data, 28, payload.Length)
        Return data
    End Function

    ''' <summary>A grey JPEG with an optional white block at the top left.</summary>
    Private Shared Function jpeg(ByVal width As Integer, ByVal height As Integer, ByVal block As Boolean) As Byte()
        ' The Using block disposes bitmap, graphics and stream; the block is a quarter of each
        ' side, 80 x 60 pixels on 320 x 240.
        Using image As New Bitmap(width, height), g As Graphics = Graphics.FromImage(image), stream As New IO.MemoryStream()
            g.Clear(Color.Gray)
            If block Then g.FillRectangle(Brushes.White, 0, 0, width \ 4, height \ 4)
            image.Save(stream, Imaging.ImageFormat.Jpeg)
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Sub assertbitmapsize(ByVal bitmap() As Byte, ByVal width As Integer, ByVal height As Integer)
        Using image As New Bitmap(New IO.MemoryStream(bitmap))
            Assert.Equal(width, image.Width)
            Assert.Equal(height, image.Height)
        End Using
    End Sub

    <Fact>
    Public Sub JpegSampleDecodesToBitmapOfItsSize()
        Dim w, h As Integer
        Dim data() As Byte = sample(jpeg(64, 48, False))
        ' The size comes back through w and h, and the returned bytes are an image that Bitmap can
        ' load, as assertbitmapsize checks.
        Dim bitmap() As Byte = New cMJPEGDecoder().DecodeMJPEGSample(28, data, data.Length, w, h)
        Assert.Equal({64, 48}, {w, h})
        assertbitmapsize(bitmap, 64, 48)
        ' Three bytes that are no JPEG decode to Nothing.
        Assert.Null(New cMJPEGDecoder().DecodeMJPEGSample(28, sample({1, 2, 3}), 31, w, h))
    End Sub

    <Fact>
    Public Sub H264SampleDecodesToBitmapOfItsSize()
        Dim w, h As Integer
        Dim decoder As New cMPEGDecoder(3)
        Dim data() As Byte = sample(Convert.FromBase64String(H264PICTURE))
        Dim bitmap() As Byte = decoder.DecodeMPEGSample(28, 21, 0, data, data.Length, 0, w, h)
        decoder.Close()
        Assert.Equal({64, 48}, {w, h})
        assertbitmapsize(bitmap, 64, 48)
    End Sub

    <Fact>
    Public Sub MotionIsFoundBetweenDifferingFramesOutsideTheMask()
        Dim decoder As New cMJPEGDecoder()
        Dim w, h, events, running As Integer
        Dim still() As Byte = sample(jpeg(320, 240, False))
        Dim moved() As Byte = sample(jpeg(320, 240, True))
        ' Both frames are decoded first, so the detector gets bitmaps, not JPEG data.
        still = decoder.DecodeMJPEGSample(28, still, still.Length, w, h)
        moved = decoder.DecodeMJPEGSample(28, moved, moved.Length, w, h)

        Dim detector As New cMotionDetector()
        detector.SetupMotion(60, 20, 30)
        ' 150 bytes are 1200 bits, one per cell of the 40 x 30 grid; all zero, no cell is masked.
        detector.SetupMask(New Byte(149) {})
        detector.ProcessFrame(still, 0)
        detector.ProcessFrame(still, 1)
        detector.GetMotionResults(events, running)
        ' After two identical frames running stays below events; the frame with the white block
        ' brings it to at least events.
        Assert.True(running < events)
        detector.ProcessFrame(moved, 2)
        detector.GetMotionResults(events, running)
        Assert.True(running >= events)

        ' The block covers cells 0-9 of rows 0-7 (of 40 x 30); masked, not one cell of it moves.
        Dim mask(149) As Byte
        For row As Integer = 0 To 7
            ' Each row of 40 cells takes 5 bytes; 255 covers cells 0 to 7 and &HC0, the two high
            ' bits of the next byte, cells 8 and 9.
            mask(row * 5) = 255
            mask(row * 5 + 1) = &HC0
        Next
        ' A new detector, so state from the first run does not carry over.
        detector = New cMotionDetector()
        detector.SetupMotion(60, 1, 30)
        detector.SetupMask(mask)
        detector.ProcessFrame(still, 0)
        detector.ProcessFrame(moved, 1)
        detector.GetMotionResults(events, running)
        Assert.True(running < events)
    End Sub

    <Fact>
    Public Sub ByteIndexOfHonoursStartAndMaxLength()
        Dim data() As Byte = {1, 13, 10, 13, 10, 5, 13, 10, 13, 10}
        Dim pattern() As Byte = {13, 10, 13, 10}
        ' A maximum length of 0 searches to the end; otherwise it counts from the start index: 2
        ' plus 7 stops at index 8, short of the match at 6 to 9, while 2 plus 8 reaches index 9.
        Assert.Equal(1, cVBPower.FastByteIndexOf(data, 0, pattern, 0))
        Assert.Equal(6, cVBPower.FastByteIndexOf(data, 2, pattern, 0))
        Assert.Equal(-1, cVBPower.FastByteIndexOf(data, 2, pattern, 7))
        Assert.Equal(6, cVBPower.FastByteIndexOf(data, 2, pattern, 8))
        Assert.Equal(-1, cVBPower.FastByteIndexOf(data, 0, {9}, 0))
    End Sub

    <Fact>
    Public Sub UpdateDownloadRaisesDownloadedWithItsResult()
        ' A listener on port 0 gets a free port from the system and is stopped so HttpListener can
        ' take that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim served As New Threading.Thread(Sub()
                                               For i As Integer = 1 To 2
                                                   Dim context As HttpListenerContext = listener.GetContext()
                                                   Dim body() As Byte = {1, 2, 3, 4}
                                                   ' Any other path gets 404 with an empty body; the
                                                   ' loop serves exactly two requests, one per download
                                                   ' below.
                                                   If context.Request.Url.AbsolutePath <> "/install/setup.msi" Then context.Response.StatusCode = 404 : body = {}
                                                   context.Response.OutputStream.Write(body, 0, body.Length)
                                                   context.Response.Close()
                                               Next
                                           End Sub)
        served.Start()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".msi")
        Dim results As New Concurrent.BlockingCollection(Of Integer)
        Dim updater As New cUpdate()
        ' Results go through a blocking collection so the test can wait up to 5 seconds for each
        ' raise of Downloaded.
        AddHandler updater.Downloaded, Sub(result As Integer) results.Add(result)
        Dim result1 As Integer
        updater.DownloadUpdate("http://127.0.0.1:" & port & "/install/missing.msi", file)
        Assert.True(results.TryTake(result1, 5000))
        ' The 404 download reports a negative result; the served one reports 0 and leaves the four
        ' body bytes in the file.
        Assert.True(result1 < 0)
        updater.DownloadUpdate("http://127.0.0.1:" & port & "/install/setup.msi", file)
        Assert.True(results.TryTake(result1, 5000))
        Assert.Equal(0, result1)
        Assert.Equal(New Byte() {1, 2, 3, 4}, IO.File.ReadAllBytes(file))
        IO.File.Delete(file)
        listener.Stop()
    End Sub

End Class
