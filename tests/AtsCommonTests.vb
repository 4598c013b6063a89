Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports atscommon
Imports Xunit

Public Class AtsCommonTests

    ' The header as the MJPEG parsers write it (version 1 = JPEG video).
    Private Shared Function parserheader(ByVal type As Short, ByVal deviceid As Short, ByVal payload As Integer) As Byte()
        ' VB array bounds are inclusive, so this holds the 28-byte header plus the payload; bytes
        ' 26 and 27 stay zero.
        Dim buffer(27 + payload) As Byte
        ' Layout: marker bytes 0-1, type word 2-3, device id 4-5, absolute timestamp 6-13, total
        ' length with header 14-17, relative timestamp 18-25, each in BitConverter's machine byte
        ' order.
        buffer(0) = &HCC : buffer(1) = &HCC
        System.Buffer.BlockCopy(BitConverter.GetBytes(type), 0, buffer, 2, 2)
        System.Buffer.BlockCopy(BitConverter.GetBytes(deviceid), 0, buffer, 4, 2)
        System.Buffer.BlockCopy(BitConverter.GetBytes(132000000000000000L), 0, buffer, 6, 8)
        System.Buffer.BlockCopy(BitConverter.GetBytes(28 + payload), 0, buffer, 14, 4)
        System.Buffer.BlockCopy(BitConverter.GetBytes(55555L), 0, buffer, 18, 8)
        ' Payload byte i holds the low 8 bits of i, giving known contents to compare after
        ' encryption.
        For i As Integer = 28 To buffer.Length - 1 : buffer(i) = CByte(i And &HFF) : Next
        Return buffer
    End Function

    <Fact>
    Public Sub SampleHeaderReadsWhatParsersWrite()
        ' A type word of 1 reads as media type 0 with subtype 1, while 256 plus an audio subtype
        ' below reads as audio with that subtype.
        Dim sample As cSample = cSample.FromHeader(parserheader(1, 7, 100), True, 0)
        Assert.Equal(7S, sample.deviceid)
        Assert.Equal(0S, sample.mediatype)
        Assert.Equal(1S, sample.mediasubtype)
        Assert.True(sample.specialvideokeyframe)
        Assert.Equal(132000000000000000L, sample.absolutetimestamp)
        Assert.Equal(55555L, sample.relativetimestamp)
        ' 128 for a 100-byte payload is 28 header bytes plus 100, so the sample buffer covers the
        ' whole sample, header included.
        Assert.Equal(128, sample.specialdatasize)
        Assert.Equal(128, sample.samplebuffer.Length)
        Dim audio As cSample = cSample.FromHeader(parserheader(256 + AudioSubTypeEnum.Pcmu, 7, 4), False, 0)
        Assert.Equal(MediaTypeEnum.AUDIO, CType(audio.mediatype, MediaTypeEnum))
        Assert.Equal(AudioSubTypeEnum.Pcmu, CType(audio.mediasubtype, AudioSubTypeEnum))
        Dim bad As Byte() = parserheader(1, 7, 0)
        ' With the first marker byte cleared the header is not recognised and FromHeader returns
        ' Nothing.
        bad(0) = 0
        Assert.Null(cSample.FromHeader(bad, False, 0))
    End Sub

    <Fact>
    Public Sub EventSourceIdsPackAndParse()
        Dim serverid, deviceid As Short
        Dim source As DeviceSource
        ' The sums below show the packing: source 255 adds 255 and the next device id adds 256, so
        ' the source takes the low 8 bits.
        Dim first As Integer = cCommon.GetDeviceEventSource(1000, 400, 0)
        Assert.Equal(first + 255, cCommon.GetDeviceEventSource(1000, 400, 255))
        Assert.Equal(first + 256, cCommon.GetDeviceEventSource(1000, 401, 0))
        Dim id As Integer = cCommon.GetDeviceEventSource(1000, 400, DeviceSource.Encoder_MotionDetected)
        cCommon.ParseDeviceEventSource(id, serverid, deviceid, source)
        Assert.Equal({1000S, 400S}, {serverid, deviceid})
        Assert.Equal(DeviceSource.Encoder_MotionDetected, source)
        Dim timeid, group, element As Integer
        Dim time As Integer = cCommon.GetTimeEventSource(1000, 65000)
        cCommon.ParseTimeEventSource(time, serverid, timeid)
        Assert.Equal({1000, 65000}, {CInt(serverid), timeid})
        Dim external As Integer = cCommon.GetExternalEventSource(12345, 99)
        ' The element is added straight onto the group's base value, 99 here.
        Assert.Equal(cCommon.GetExternalEventSource(12345, 0) + 99, external)
        cCommon.ParseExternalEventSource(external, group, element)
        Assert.Equal({12345, 99}, {group, element})
        ' Each packed id must pass exactly one of the three kind tests, and 0 must pass none.
        For Each value As Integer In {id, time, external, 0}
            Dim kinds() As Boolean = {cCommon.IsEventSourceDevice(value), cCommon.IsEventSourceTime(value), cCommon.IsEventSourceExternal(value)}
            Assert.Equal(If(value = 0, 0, 1), kinds.Count(Function(k) k))
        Next
    End Sub

    <Fact>
    Public Sub CryptRoundTripsSamplesAndStrings()
        Dim plain As Byte() = parserheader(1, 3, 50)
        Dim size As Integer
        ' Encryption keeps the length; marker byte 1 must turn from &HCC to &HCD while the length
        ' field at offset 14 stays readable, and only the payload changes.
        Dim encrypted As Byte() = New cCrypt({1, 2, 3}).EncryptSampleData(plain, plain.Length, size)
        Assert.Equal(plain.Length, size)
        Assert.Equal(&HCD, CInt(encrypted(1)))
        Assert.Equal(plain.Length, BitConverter.ToInt32(encrypted, 14))
        Assert.NotEqual(plain.Skip(28), encrypted.Skip(28))
        ' Relabelling the absolute time (as the recorder does for time lapse) keeps it decryptable.
        System.Buffer.BlockCopy(BitConverter.GetBytes(1L), 0, encrypted, 6, 8)
        ' The same key restores the payload and the &HCC marker although bytes 6-13 differ from
        ' when the sample was encrypted.
        Dim decrypted As Byte() = New cCrypt({1, 2, 3}).DecryptSampleData(encrypted, size, size)
        Assert.Equal(plain.Skip(28), decrypted.Skip(28))
        Assert.Equal(&HCC, CInt(decrypted(1)))
        ' A sample still carrying the plain &HCC marker is refused with Nothing.
        Assert.Null(New cCrypt({1, 2, 3}).DecryptSampleData(plain, plain.Length, plain.Length))
        Assert.Equal("geheim ü", cCrypt.DecryptString(cCrypt.EncryptString("geheim ü")))
        ' Text that is not valid Base64 decrypts to an empty string instead of throwing.
        Assert.Equal("", cCrypt.DecryptString("not base64!"))
    End Sub

    <Fact>
    Public Sub BigStreamWritesAppendsAndReads()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim stream As New cBigStream(folder, 4096)
        stream.Init()
        Dim position As Long = 0
        ' Writing 3 bytes with 24 and True moves position from 0 to 27, the 3 bytes plus 24; the
        ' patch below with False leaves its position at 3.
        Assert.Equal(3, stream.Write({1, 2, 3}, 3, position, 24, True))
        Assert.Equal(27L, position)
        Dim patch As Long = 3
        stream.Write({9, 9}, 2, patch, 0, False)
        Assert.Equal(3L, patch)
        Dim buffer(6) As Byte
        position = 0
        ' The expected buffer is a 0, then stream bytes 1, 2, 3 from the first write and 9, 9
        ' patched in at stream offset 3, matching the last argument 1 as the first buffer index
        ' filled.
        Assert.Equal(6, stream.Read(buffer, 6, position, 1))
        Assert.Equal(New Byte() {0, 1, 2, 3, 9, 9, 0}, buffer)
        Assert.Equal(6L, position)
        ' A handler that reports 0 committed bytes makes an appending write at the end of the
        ' stream return a negative result.
        AddHandler stream.FreeSpace, Sub(ByRef committed As Long) committed = 0
        position = stream.Length
        Assert.True(stream.Write({1}, 1, position, 0, True) < 0)
        ' Remove deletes the backing mediastore.dat in the folder.
        stream.Remove()
        Assert.False(File.Exists(Path.Combine(folder, "mediastore.dat")))
    End Sub

    <Fact>
    Public Sub SharedMutexReleaseWaitDrainsHolders()
        Dim gate As New cSharedMutex
        ' Two holders enter at once; ReleaseWait on another thread then refuses new entries and
        ' blocks until every holder has left, which is why released is still False after one
        ' Leave.
        Assert.True(gate.TryEnter())
        Assert.True(gate.TryEnter())
        Dim released As Boolean
        Dim closer As New Thread(Sub()
                                     gate.ReleaseWait()
                                     released = True
                                 End Sub)
        closer.Start()
        Thread.Sleep(200)
        Assert.False(gate.TryEnter())
        gate.Leave()
        Thread.Sleep(100)
        Assert.False(released)
        gate.Leave()
        Assert.True(closer.Join(2000))
        Assert.False(gate.TryEnter())
        ' After the drain the gate stays closed until Reset reopens it.
        gate.Reset()
        Assert.True(gate.TryEnter())
    End Sub

    <Fact>
    Public Sub WSDiscoveryListsDevicesAnsweringOnLoopback()
        ' The responder binds an ephemeral loopback port, and discovery is pointed at that address
        ' and port.
        Using responder As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port As Integer = CType(responder.Client.LocalEndPoint, IPEndPoint).Port
            Dim answer As New Thread(Sub()
                                         Dim remote As New IPEndPoint(IPAddress.Any, 0)
                                         Dim probe As String = Encoding.UTF8.GetString(responder.Receive(remote))
                                         ' Only a probe asking for NetworkVideoTransmitter devices
                                         ' gets a reply; any other datagram ends the thread
                                         ' without one.
                                         If Not probe.Contains("NetworkVideoTransmitter") Then Return
                                         Dim match As Byte() = Encoding.UTF8.GetBytes(
                                             "<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" xmlns:a=""http://schemas.xmlsoap.org/ws/2004/08/addressing"" xmlns:d=""http://schemas.xmlsoap.org/ws/2005/04/discovery""><s:Body><d:ProbeMatches><d:ProbeMatch>" &
                                             "<a:EndpointReference><a:Address>urn:uuid:cam-1</a:Address></a:EndpointReference>" &
                                             "<d:Scopes>onvif://www.onvif.org/type/video onvif://www.onvif.org/name/Front%20door</d:Scopes>" &
                                             "<d:XAddrs>http://127.0.0.1:8080/onvif/device_service</d:XAddrs></d:ProbeMatch></d:ProbeMatches></s:Body></s:Envelope>")
                                         responder.Send(match, match.Length, remote)
                                     End Sub)
            answer.Start()
            Dim discovery As New cWSDiscovery("127.0.0.1", port, 1000)
            Dim found As Dictionary(Of String, cWSDiscovery.cDiscoveryEntry) = discovery.GetWSDictionary
            discovery.Close()
            ' Entries are keyed by endpoint address; the percent-encoded name scope is decoded to
            ' Front door, and the XAddrs value becomes the address list.
            Assert.Equal("Front door", found("urn:uuid:cam-1").name)
            Assert.Equal({"http://127.0.0.1:8080/onvif/device_service"}, found("urn:uuid:cam-1").addresslist)
        End Using
    End Sub

End Class
