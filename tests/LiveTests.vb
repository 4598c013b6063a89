Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports atscommon
Imports atscomm
Imports Xunit

''' <summary>
''' A media connection to the service's SERVERPORT: the group byte, the 8-byte connection id, then
''' the samples (28-byte header and payload) the service sends, kept as they come.
''' </summary>
Public Class MediaLink
    Implements IDisposable

    ''' <summary>
    ''' Connection id the service sends as the first 8 bytes after the group byte; the open and
    ''' upload commands carry it so the service can tie a device's stream to this socket.
    ''' </summary>
    Public ReadOnly Id As Long
    Private ReadOnly socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    ''' <summary>
    ''' Every whole sample (header plus payload) in arrival order. It is also the monitor that
    ''' receive pulses and WaitSamples waits on, so every access is inside SyncLock on it.
    ''' </summary>
    Private ReadOnly samples As New List(Of Byte())

    ''' <summary>A matrix connection receiving the device's stream (0 video, 2 audio), as a client asks for it.</summary>
    Public Shared Function View(ByVal host As ServiceHost, ByVal deviceid As Integer, ByVal stream As Integer) As MediaLink
        ' The connection must exist before the command because its Id is one of the open fields.
        ' Ask is given the reply fields to expect: openresult for this device and this id, with
        ' ok.
        Dim link As New MediaLink(host.ServerPort, eConnectionGroup.Matrix)
        host.Ask("media | open | " & stream & " | 0 | " & deviceid & " | " & link.Id & " | 0 | 0", "media", "openresult", CStr(deviceid), CStr(link.Id), "ok")
        Return link
    End Function

    ''' <summary>
    ''' The order is fixed: send the group byte, read exactly the 8 id bytes on this thread, and
    ''' only then start the reader, so the id is never parsed as a sample header.
    ''' </summary>
    Public Sub New(ByVal port As Integer, ByVal group As eConnectionGroup)
        socket.Connect("127.0.0.1", port)
        socket.Send(New Byte() {CByte(group)})
        Id = BitConverter.ToInt64(read(8), 0)
        Dim reader As New Thread(AddressOf receive)
        reader.IsBackground = True
        reader.Start()
    End Sub

    ''' <summary>
    ''' Loops because Receive may return fewer bytes than asked for. A return of 0 or less means the
    ''' peer closed, and the EndOfStreamException then ends the receive loop.
    ''' </summary>
    Private Function read(ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer
        While offset < count
            Dim n As Integer = socket.Receive(data, offset, count - offset, SocketFlags.None)
            If n <= 0 Then Throw New EndOfStreamException()
            offset += n
        End While
        Return data
    End Function

    Private Sub receive()
        ' Any failure ends the thread silently, whether the socket was closed by Dispose or the
        ' stream ended. Samples already kept stay readable.
        Try
            Do
                Dim header() As Byte = read(cSample.HEADERSIZE)
                ' The Int32 at header offset 14 is the sample's total length, header included, so
                ' the payload is that minus HEADERSIZE. For example, a total of 828 with a 28-byte
                ' header reads 800 more bytes.
                Dim sample() As Byte = header.Concat(read(BitConverter.ToInt32(header, 14) - cSample.HEADERSIZE)).ToArray()
                SyncLock samples
                    samples.Add(sample)
                    ' Wakes any WaitSamples blocked on the list so it rechecks at once instead of
                    ' after its 500 ms timeout.
                    Monitor.PulseAll(samples)
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops the kept samples so later waits only see samples that arrive after this call.
    ''' </summary>
    Public Sub Clear()
        SyncLock samples
            samples.Clear()
        End SyncLock
    End Sub

    ''' <summary>The first count samples kept of media type 0 (video) or 1 (audio), waiting up to seconds; fewer when time is up.</summary>
    Public Function WaitSamples(ByVal mediatype As Integer, ByVal count As Integer, Optional ByVal seconds As Integer = 30) As List(Of Byte())
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        SyncLock samples
            Do
                ' Byte 3 of the header is the media type, the same byte SendAudio sets to 1. The
                ' whole list is filtered on each pass, so the result is always the first count
                ' matches kept, not only new ones.
                Dim found As List(Of Byte()) = samples.Where(Function(s) s(3) = mediatype).Take(count).ToList()
                ' The check runs before any wait, so even a zero-second limit gets one look. When
                ' the deadline passes, found may be shorter than count, or empty.
                If found.Count = count OrElse Date.Now > deadline Then Return found
                ' Wait releases the lock so receive can add samples. The 500 ms cap makes the
                ' deadline get checked even when nothing arrives.
                Monitor.Wait(samples, 500)
            Loop
        End SyncLock
    End Function

    Public Function WaitSample(ByVal mediatype As Integer, Optional ByVal seconds As Integer = 30) As Byte()
        ' Nothing when no sample of that type arrived in time.
        Return WaitSamples(mediatype, 1, seconds).FirstOrDefault()
    End Function

    ''' <summary>Audio samples (G.711 mu-law) of data, 800 bytes each.</summary>
    Public Sub SendAudio(ByVal data() As Byte)
        ' Cuts data into 800-byte chunks, the last one shorter: 6000 bytes gives seven samples of
        ' 800 and one of 400. An empty array sends nothing.
        For offset As Integer = 0 To data.Length - 1 Step 800
            Dim size As Integer = Math.Min(800, data.Length - offset)
            ' Header bytes not written below stay zero.
            Dim sample(cSample.HEADERSIZE + size - 1) As Byte
            sample(0) = &HCC : sample(1) = &HCC : sample(2) = 2 : sample(3) = 1
            ' Total length, header included, at offset 14, the same field receive reads back.
            Array.Copy(BitConverter.GetBytes(sample.Length), 0, sample, 14, 4)
            Array.Copy(data, offset, sample, cSample.HEADERSIZE, size)
            socket.Send(sample)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the socket makes the reader's blocked Receive fail, which ends its thread.
        socket.Close()
    End Sub

End Class

''' <summary>
''' HTTP cameras of each brand, each a stand-in at its own port: 1 Axis (AXIS214, audio and
''' talk-back), 2 Axis (AXIS211, the second Axis parser), 3 IQeye, 4 Sanyo (audio, talk-back),
''' 5 Panasonic BB-HCM735 (audio), 6 Panasonic WV-NS202 (audio), 7 the program's own MJPEG type,
''' 8 the fake-video device, 9 an Axis camera for the down-and-back job, 10 a mobile camera.
''' </summary>
Public Class LiveHttpFixture
    Inherits ServiceHost

    ''' <summary>
    ''' Written into SYSTEM as VIRTUALPORT before Start; the virtual port test connects to it.
    ''' </summary>
    Public ReadOnly VirtualPort As Integer = FreePort()
    ''' <summary>
    ''' Maps a device id to the port of its HTTP camera process. Devices 8 and 10 have no entry.
    ''' </summary>
    Public ReadOnly CameraPorts As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Three JPEGs from the stubs media folder. IsFrame matches payloads against them, and the
    ''' third is also the fake device's image.
    ''' </summary>
    Public ReadOnly Frames As Byte()() = (From i In {1, 2, 3} Select File.ReadAllBytes(Path.Combine(StubFolder, "media", "frame" & i & ".jpg"))).ToArray()

    ''' <summary>
    ''' Four directory levels above the test binaries' folder, then stubs/camera.
    ''' </summary>
    Public Shared ReadOnly StubFolder As String = Path.Combine(New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Parent.Parent.Parent.FullName, "stubs", "camera")

    Public Sub New()
        ' Parallel arrays indexed by device id minus 1. An empty brand means no camera process is
        ' started for that device.
        Dim brands() As String = {"axis", "axis", "iqeye", "sanyo", "panasonic2", "panasonic", "own", "", "axis"}
        Dim types() As Integer = {110, 10, 20, 40, 50, 51, 10000, 10002, 110}
        Dim audio() As Integer = {2, 0, 0, 2, 1, 1, 0, 0, 0}
        For i As Integer = 0 To 8
            Dim deviceid As Integer = i + 1
            ' Output lines are discarded. Each camera gets the same credentials and its own
            ' talk-back file path.
            If brands(i) <> "" Then CameraPorts(deviceid) = Camera(brands(i), Sub(line) Return, "--user root --password pass --talkback """ & TalkBack(deviceid) & """")
            AddDevice(deviceid, types(i), 1, 0)
            ' Device 8 has no camera, so its address gets port 1. Only device 9 is marked
            ' persistent.
            Sql("UPDATE DEVICES SET address=?,audiomode=?,persistent=? WHERE id=?", "127.0.0.1:" & If(brands(i) = "", 1, CameraPorts(deviceid)), audio(i), If(deviceid = 9, 1, 0), deviceid)
        Next
        ' Device 10 has no camera process; its address is the name that camera prepare and camera
        ' open use in the mobile test.
        AddDevice(10, 10001, 1, 0)
        Sql("UPDATE DEVICES SET address='[atsm]phone',persistent=0 WHERE id=10")
        Directory.CreateDirectory(Path.Combine(ServiceFolder, "fake"))
        ' Device 8's payload is later compared byte for byte with this file.
        File.WriteAllBytes(Path.Combine(ServiceFolder, "fake", "fake.jpg"), Frames(2))
        Sql("UPDATE SYSTEM SET value=? WHERE variable='VIRTUALPORT'", VirtualPort.ToString())
        Sql("UPDATE SYSTEM SET value=? WHERE variable='MULTICASTMEDIAPORT'", FreePort().ToString())
        ' Runs after all database rows are written.
        Start()
    End Sub

    Public Function TalkBack(ByVal deviceid As Integer) As String
        ' The camera process for this device is given this path by --talkback, and the talk-back
        ' test reads the file back.
        Return Path.Combine(Root, "talkback" & deviceid & ".bin")
    End Function

    ''' <summary>A JPEG sample's payload is one of the stand-in's frames (Panasonic's with a comment segment put in).</summary>
    Public Function IsFrame(ByVal sample() As Byte, ByVal deviceid As Integer) As Boolean
        Dim jpeg() As Byte = sample.Skip(cSample.HEADERSIZE).ToArray()
        ' Checks the Int16 device id at offset 4, byte 2 equal to 1, the JPEG start FF D8, and
        ' that the payload ends with one of the frames minus its first 2 bytes. Comparing only the
        ' tail allows bytes put in after the start marker: a 1000-byte frame in a 1040-byte
        ' payload is compared from payload offset 42 and frame offset 2, 998 bytes each.
        Return BitConverter.ToInt16(sample, 4) = deviceid AndAlso sample(2) = 1 AndAlso jpeg(0) = &HFF AndAlso jpeg(1) = &HD8 AndAlso
            Frames.Any(Function(f) jpeg.Length >= f.Length AndAlso jpeg.Skip(jpeg.Length - f.Length + 2).SequenceEqual(f.Skip(2)))
    End Function
End Class

''' <summary>
''' xUnit does not run classes of one collection in parallel, so these tests never run alongside
''' other "service" classes.
''' </summary>
<Collection("service")>
Public Class LiveHttpTests
    Implements IClassFixture(Of LiveHttpFixture)

    Private ReadOnly host As LiveHttpFixture

    Public Sub New(ByVal fixture As LiveHttpFixture)
        host = fixture
    End Sub

    <Fact>
    Public Sub LiveVideoOfEachBrandReachesTheClientAsTheCameraSentIt()
        ' One device at a time; each link is disposed before the next is opened.
        For deviceid As Integer = 1 To 8
            Using link As MediaLink = MediaLink.View(host, deviceid, 0)
                Dim sample() As Byte = link.WaitSample(0)
                Assert.True(sample IsNot Nothing AndAlso host.IsFrame(sample, deviceid), "device " & deviceid)
                ' Only the fake device's payload must equal the frame exactly.
                If deviceid = 8 Then Assert.Equal(host.Frames(2), sample.Skip(cSample.HEADERSIZE))
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A mobile camera pushes its frames on a Proxy connection that camera open hands to its
    ''' device: each frame reaches a viewer once, whether camera open comes before or after the
    ''' first viewer.
    ''' </summary>
    <Fact>
    Public Sub MobileCameraFramesReachAViewerOnce()
        ' The expected reply maps the address to device 10.
        host.Ask("camera | prepare | [atsm]phone", "camera", "prepareresult", "[atsm]phone", "10")
        ' First pass opens the camera before any viewer; second pass opens the viewer first.
        For Each viewerfirst As Boolean In {False, True}
            Using camera As New MediaLink(host.ServerPort, eConnectionGroup.Proxy)
                Dim viewer As MediaLink = If(viewerfirst, MediaLink.View(host, 10, 0), Nothing)
                host.Ask("camera | open | [atsm]phone | 10 | " & camera.Id & " | video", "camera", "openresult", "[atsm]phone", "10", CStr(camera.Id), "ok")
                If viewer Is Nothing Then viewer = MediaLink.View(host, 10, 0)
                Using viewer
                    ' The receiver passes the payloads on whatever their sample header says.
                    For Each frame As Byte() In host.Frames
                        ' Each frame is wrapped in a boundary line and a Content-Length header.
                        ' SendAudio serves only to frame the bytes into samples of at most 800, so
                        ' a larger frame spans several samples.
                        camera.SendAudio(Text.Encoding.ASCII.GetBytes("--ateasboundary" & vbCrLf & "Content-Length:" & frame.Length & vbCrLf).Concat(frame).ToArray())
                    Next
                    ' Asks for one sample more than was sent, with a 5-second limit. The wait
                    ' therefore runs to its deadline, and a frame delivered twice shows up as an
                    ' extra sample.
                    Dim samples As List(Of Byte()) = viewer.WaitSamples(0, host.Frames.Length + 1, 5)
                    Assert.Equal(host.Frames.Length, samples.Count)
                    Assert.True(samples.All(Function(sample) host.IsFrame(sample, 10)), "viewer first: " & viewerfirst)
                End Using
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CameraAudioReachesTheClient()
        ' The devices the fixture gave a nonzero audio mode.
        For Each deviceid As Integer In {1, 4, 5, 6}
            Using link As MediaLink = MediaLink.View(host, deviceid, 2)
                Dim sample() As Byte = link.WaitSample(1)
                Assert.True(sample IsNot Nothing AndAlso sample.Length > cSample.HEADERSIZE AndAlso sample(2) > 0, "device " & deviceid)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TalkBackReachesAxisAndSanyo()
        ' The 6000 bytes repeat every 251, which divides neither 480 nor 2950, so a dropped or
        ' reordered block changes the bytes compared.
        Dim data() As Byte = Enumerable.Range(0, 6000).Select(Function(i) CByte(i Mod 251)).ToArray()
        For Each deviceid As Integer In {1, 4}
            Using link As New MediaLink(host.ServerPort, eConnectionGroup.MediaUpload)
                ' The ping is asked for after the upload command, so its reply means the upload
                ' was handled before any audio is sent.
                host.Ask("media | upload | " & deviceid & " | " & link.Id & vbLf & "net | ping", "net", "ping")
                link.SendAudio(data)
                ' Axis takes blocks of 480 bytes; Sanyo blocks of 2950 behind a 20-byte header ending in the length.
                Dim expected() As Byte = If(deviceid = 1, data.Take(5760).ToArray(), New Byte(17) {}.Concat({CByte(11), CByte(134)}).Concat(data.Take(2950)).ToArray())
                Dim deadline As Date = Date.Now.AddSeconds(20)
                ' Polls for up to 20 seconds until the file reaches the expected length. Only that
                ' prefix is compared below, so extra bytes don't fail the test.
                While (Not File.Exists(host.TalkBack(deviceid)) OrElse New FileInfo(host.TalkBack(deviceid)).Length < expected.Length) AndAlso Date.Now < deadline
                    Thread.Sleep(200)
                End While
                Assert.Equal(expected, File.ReadAllBytes(host.TalkBack(deviceid)).Take(expected.Length))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MulticastStreamReachesTheGroupOnLoopbackUntilItsLastViewerCloses()
        ' Its second field differs from the one View sends. Fields 5 and 6 of the reply are used
        ' below as the group address and the UDP port.
        Dim reply() As String = host.Ask("media | open | 0 | 1 | 3 | 501 | 0 | 0", "media", "openresult", "3", "501", "ok")
        Using receiver As New UdpClient()
            ' Must be set before Bind so the port can be shared with other sockets bound to it.
            receiver.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            receiver.Client.Bind(New IPEndPoint(IPAddress.Any, CInt(reply(6))))
            receiver.JoinMulticastGroup(IPAddress.Parse(reply(5)), IPAddress.Loopback)
            receiver.Client.ReceiveTimeout = 20000
            ' Each datagram: Int32 sample number, Int16 fragment index, Int16 count, Int32 length, data.
            Dim parts As New Dictionary(Of Integer, SortedDictionary(Of Short, Byte()))
            Dim sample() As Byte = Nothing
            Do While sample Is Nothing
                Dim datagram() As Byte = receiver.Receive(Nothing)
                Dim number As Integer = BitConverter.ToInt32(datagram, 0)
                ' Fragments are grouped by sample number and sorted by fragment index, so joining
                ' them gives the sample in order.
                If Not parts.ContainsKey(number) Then parts(number) = New SortedDictionary(Of Short, Byte())
                ' Skips the 12-byte fragment header.
                parts(number)(BitConverter.ToInt16(datagram, 4)) = datagram.Skip(12).ToArray()
                ' Done once the distinct fragment indexes reach the count at offset 6: with a
                ' count of 3, indexes 0, 1 and 2 must all arrive. A repeated index overwrites and
                ' does not add to the count.
                If parts(number).Count = BitConverter.ToInt16(datagram, 6) Then sample = parts(number).Values.SelectMany(Function(p) p).ToArray()
            Loop
            Assert.True(host.IsFrame(sample, 3))

            host.Ask("media | close | 0 | 1 | 3 | 501 | 0", "media", "closeresult", "3", "501", "ok")
            ' Gives datagrams already on the way time to arrive. After this, a stream still
            ' running would deliver 1000 datagrams, while a stopped one makes Receive time out
            ' after 3 seconds with a SocketException.
            Thread.Sleep(1000)
            receiver.Client.ReceiveTimeout = 3000
            Assert.Throws(Of SocketException)(Sub() Enumerable.Range(0, 1000).ToList().ForEach(Sub(i) receiver.Receive(Nothing)))
        End Using
    End Sub

    <Fact>
    Public Sub VirtualPortForwardsToTheDeviceUntilClosed()
        ' Points forwarding at device 2. The ping reply confirms the command was handled before
        ' connecting.
        host.Ask("device | virtualport | 2" & vbLf & "net | ping", "net", "ping")
        Using web As New WebClient()
            ' The answer comes from device 2's camera through the forwarded port.
            Assert.Contains("brand=axis", web.DownloadString("http://127.0.0.1:" & host.VirtualPort & "/control"))
        End Using
        host.Ask("device | virtualport | 0" & vbLf & "net | ping", "net", "ping")
        ' After forwarding is closed with 0, the connection must be refused.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", host.VirtualPort).Close())
    End Sub

    <Fact>
    Public Sub CameraGoneAndBackPingEventsAndTheParserReconnects()
        ' The ping event source id for the admin user and device 9.
        Dim ping As String = CStr(cCommon.GetDeviceEventSource(ServiceHost.ADMINID, 9, DeviceSource.Ping))
        Dim schedule As String = New String("1"c, 96)
        ' The schedule string is sent seven times. The reply must be tagged with device 9.
        host.Ask("device | update | eventsource | 9 | 2 | 0 | ping" & String.Concat(Enumerable.Repeat(" | " & schedule, 7)) & " | 0 | 2 | 0 | 0 | 2 | 0", "device", "updatesourceresult", "9")
        Using link As MediaLink = MediaLink.View(host, 9, 0)
            ' The stream must be flowing before the outage.
            Assert.NotNull(link.WaitSample(0))
            Dim down As Date = Date.Now
            Using web As New WebClient()
                ' Asks device 9's camera to go down for 15 seconds, the same span checked below.
                web.DownloadString("http://127.0.0.1:" & host.CameraPorts(9) & "/control?down=15")
            End Using
            ' Waits for the ping event to start.
            waitevent(ping, False)
            Thread.Sleep(2000)
            ' Waits 2 seconds and then drops samples kept from before the outage, so the wait
            ' below only counts later ones.
            link.Clear()
            ' The silent stream is dropped by the parser's one-minute watchdog, which connects again.
            Assert.NotNull(link.WaitSample(0, 100))
            ' The new sample must have come after the 15-second outage.
            Assert.True(Date.Now > down.AddSeconds(15))
            waitevent(ping, True)
        End Using
    End Sub

    ''' <summary>The broadcast "event id time 0" that ends the event, or any other one that starts it.</summary>
    Private Sub waitevent(ByVal id As String, ByVal ended As Boolean)
        Dim deadline As Date = Date.Now.AddSeconds(60)
        ' Searches every message each pass. The Length check guards the index into field 3, and a
        ' field 3 of "0" marks the end of an event.
        Do Until host.Messages().Any(Function(m) m.Length > 3 AndAlso m(0) = "event" AndAlso m(1) = id AndAlso (m(3) = "0") = ended)
            ' Fails the test once 60 seconds pass without a match.
            Assert.True(Date.Now < deadline, "no event " & id & If(ended, " end", ""))
            Thread.Sleep(500)
        Loop
    End Sub

End Class

''' <summary>
''' The RTSP camera stand-in on port 554 (the service always connects there): 1 Axis H.264 over
''' UDP with audio, 2 Sanyo MJPEG over TCP interleaved.
''' </summary>
Public Class LiveRtspFixture
    Inherits ServiceHost

    Public Sub New()
        ' Starts the RTSP script on port 554 and discards its output.
        Run("/usr/bin/python3", """" & Path.Combine(LiveHttpFixture.StubFolder, "rtspcamera.py") & """ --port 554 --user root --password pass", Sub(line) Return)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Try
                ' Retries every 200 ms until the port accepts. After 30 seconds the filter is
                ' false, so the SocketException escapes and the fixture fails.
                Call New TcpClient("127.0.0.1", 554).Close()
                Exit Do
            Catch ex As SocketException When Date.Now < deadline
                Thread.Sleep(200)
            End Try
        Loop
        AddDevice(1, 110, 1, 0)
        AddDevice(2, 40, 1, 0)
        ' Addresses carry no port. Only device 1 gets an audio mode.
        Sql("UPDATE DEVICES SET address='127.0.0.1',audiomode=1 WHERE id=1")
        Sql("UPDATE DEVICES SET address='127.0.0.1' WHERE id=2")
        Sql("UPDATE STREAMS SET mediatypeid=3,profile='axrtpu' WHERE deviceid=1")
        Sql("UPDATE STREAMS SET mediatypeid=2,profile='axrtsp' WHERE deviceid=2")
        ' Runs after the DEVICES and STREAMS rows are written.
        Start()
    End Sub

End Class

<Collection("service")>
Public Class LiveRtspTests
    Implements IClassFixture(Of LiveRtspFixture)

    Private ReadOnly host As LiveRtspFixture

    Public Sub New(ByVal fixture As LiveRtspFixture)
        host = fixture
    End Sub

    <Fact>
    Public Sub RtspH264LiveDecodesAndItsAudioComes()
        Dim decoder As New atsdecode.cMPEGDecoder(3)
        Dim width, height As Integer
        Using link As MediaLink = MediaLink.View(host, 1, 0)
            ' Needs 20 video samples within the default 30 seconds.
            Dim samples As List(Of Byte()) = link.WaitSamples(0, 20)
            Assert.Equal(20, samples.Count)
            ' Annex B: each sample starts with a start code.
            Assert.All(samples, Sub(s) Assert.Equal(New Byte() {0, 0, 1}, s.Skip(cSample.HEADERSIZE + If(s(30) = 0, 1, 0)).Take(3)))
            ' At least one sample must decode; width and height are filled by the decoder.
            Assert.True(samples.Any(Function(s) decoder.DecodeMPEGSample(cSample.HEADERSIZE, s(2), 1, s, s.Length, 0, width, height) IsNot Nothing))
            Assert.Equal({320, 240}, {width, height})
            ' The RTSP parser's audio comes with its video.
            Assert.NotNull(link.WaitSample(1))
        End Using
        decoder.Close()
    End Sub

    <Fact>
    Public Sub RtspMjpegLiveDecodes()
        Dim width, height As Integer
        Using link As MediaLink = MediaLink.View(host, 2, 0)
            Dim sample() As Byte = link.WaitSample(0)
            ' The decoder fills width and height; the result must not be Nothing.
            Assert.NotNull(New atsdecode.cMJPEGDecoder().DecodeMJPEGSample(cSample.HEADERSIZE, sample, sample.Length, width, height))
            Assert.Equal({320, 240}, {width, height})
        End Using
    End Sub

End Class
