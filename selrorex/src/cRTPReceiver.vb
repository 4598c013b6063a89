' Reassembles an RTP stream for a single SSRC and payload type from datagrams that arrive either
' on a UDP socket opened by Start or through direct PassPacket calls. Each datagram is parsed and
' filtered, fed into jitter and sequence statistics, given an extended sequence number, and held
' in a list sorted by that number. publishpackets hands held packets in ascending order to the
' subclass's processrtppacket once they have waited the configured threshold. It runs at the start
' of every PassPacket and from a one-shot timer that is re-armed after each stored packet. Three
' AutoResetEvents act as locks over the statistics, the packet store and the timer, and
' getrealtimestamps lets subclasses map RTP timestamps onto the clock of timer.
Imports belnotec
Imports dalbemex

Public MustInherit Class cRTPReceiver

    ''' <summary>
    ''' Parsed header fields plus a private copy of the whole datagram. The offsets index into
    ''' packetdata, timestamp is the local receive time from timer.GetRelativeTimeStamp, and
    ''' sequenceex is the extended sequence number used as the store key.
    ''' </summary>
    Protected Class cRTPPacket
        Public rtpversion As Integer
        Public ispadded As Boolean
        Public padcount As Integer
        Public isextended As Boolean
        Public csrccount As Integer
        Public ismarked As Boolean
        Public payload As Integer
        Public sequence As Integer
        Public rtptimestamp As UInteger
        Public ssrc As UInteger
        Public rtpheaderoffset As Integer
        Public payloadoffset As Integer
        Public payloadsize As Integer
        Public extensionspec As Integer
        Public extensionstart As Integer
        Public extensionsize As Integer
        Public packetdata() As Byte
        Public packetdatasize As Integer
        Public timestamp As Long
        Public sequenceex As Long
        Public userdata1 As Integer
        Public userdata2 As Integer
    End Class

    Public Delegate Sub MediaSampleEventHandler(ByVal sample As cSample, ByVal state As cRTSPState)
    Public Event MediaSample As MediaSampleEventHandler

    Public Delegate Sub ExtensionEventHandler(ByVal data() As Byte, ByVal size As Integer)
    Public Event Extension As ExtensionEventHandler

    Protected Const PACKETREORDERING As Integer = 20

    Protected Const ISSYNCPOINT As Short = &H111
    Protected Const NOSYNCPOINT As Short = &H110

    ''' <summary>
    ''' Sequence acceptance window around the highest number seen: up to 3000 ahead or 100 behind,
    ''' with wrap-around at 65536; see issequencevalid.
    ''' </summary>
    Private Const RTPMAXSEQAHEAD As Integer = 3000
    Private Const RTPMAXSEQBEHIND As Integer = 100
    ''' <summary>
    ''' Store capacity; when it is full, the entry with the lowest extended sequence is dropped to
    ''' make room.
    ''' </summary>
    Private Const RTPMAXPACKETS As Integer = 1600

    ''' <summary>
    ''' 30 and 40 minutes expressed in 100 ns ticks (minutes × 60 × 10,000,000), the unit of the
    ''' timer stamps; getrealtimestamps uses them to renew its time reference.
    ''' </summary>
    Private Const RTPTIMESYNCPERIOD1 As Long = 30L * 60 * 10000000
    Private Const RTPTIMESYNCPERIOD2 As Long = 40L * 60 * 10000000

    Protected timer As cTimer

    Private rtpssrc As UInteger
    Private rtpssrcset As Boolean
    Private rtppayload As Integer
    Private rtptransport As RTPTransport
    Private rtpudpport As Integer
    Private rtptimethresholdms As Integer
    ''' <summary>
    ''' Threshold converted from milliseconds to 100 ns ticks so it can be compared with receive
    ''' stamps; 200 ms gives 2,000,000.
    ''' </summary>
    Private rtptimethreshold100ns As Integer
    Private rtptimestampfrequency As Integer
    Private rtpparseextension As Boolean

    Private packetstorelist As New SortedList(Of Long, cRTPPacket)

    ''' <summary>
    ''' The cycle starts at 1 so a packet that wraps backward into the previous cycle still gets a
    ''' non-negative key (cycle 0). A high mark of -1 means no packet yet, and a published key of -1
    ''' means nothing has been published yet.
    ''' </summary>
    Private rtpsequencecycle As Long = 1
    Private rtpsequencehigh As Integer = -1
    Private rtpsequenceexpublished As Long = -1

    ''' <summary>
    ''' Separate 16-bit wrap counter reported in the statistics; it starts at 0 and rolls over from
    ''' 65535 back to 0.
    ''' </summary>
    Private rtpsequencecycle2 As UShort

    ''' <summary>
    ''' Each event is created signaled, so each WaitOne/Set pair acts as a non-reentrant lock.
    ''' packetstorehandle guards packetstorelist and rtpsequenceexpublished, rtpstathandle guards
    ''' the sequence and stat fields, and timerhandle guards the publishtimer reference.
    ''' </summary>
    Private packetstorehandle As New Threading.AutoResetEvent(True)
    Private rtpstathandle As New Threading.AutoResetEvent(True)
    Private timerhandle As New Threading.AutoResetEvent(True)

    Private publishtimer As Threading.Timer

    Private udpreceiver As cUDPReceiver

    Private statrtppacketsreceived As Long
    Private statrtpinitialsequenceex As Long = -1
    Private statrtpjitter As Long
    Private statrtpjitterinitialized As Boolean
    Private statrtplastrtptimestamp As UInteger
    Private statrtplastreceivetime As Long

    Private udpsocket As Net.Sockets.Socket

    Private rtspstate As cRTSPState

    Private rtpsynctime As Boolean
    Private rtpinitialclocktimestamp As Long
    Private rtpabsolutetimereference As Long
    Private rtprelativetimereference As Long
    Private rtptimereference As Long
    Private rtpoverflow As Long
    Private rtpoutofrange As Boolean

    Public Sub New(ByVal state As cRTSPState, ByVal ssrc As String, ByVal payload As Integer, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal udpport As Integer, ByVal timethreshold As Integer, ByVal timestampfrequency As Integer, ByVal parseextension As Boolean, ByVal synctimewithrtp As Boolean, ByVal initialclocktimestamp As Long)
        Dim temp(3) As Byte
        rtspstate = state
        ' The SSRC string is read as eight hex digits, two per byte. If it is empty, the SSRC is
        ' latched from the first version-2 packet in creatertppacket.
        If ssrc <> String.Empty Then
            For i As Integer = 0 To 3
                temp(i) = cCommon.FromHex(ssrc.Substring(i * 2, 2), 0)
            Next
            rtpssrc = cBitPower.FastConvert4(temp, 0)
            rtpssrcset = True
        End If
        rtppayload = payload
        rtptransport = transport
        Me.timer = timer
        rtpudpport = udpport
        rtptimethresholdms = timethreshold
        rtptimethreshold100ns = timethreshold * 10000
        rtptimestampfrequency = timestampfrequency
        rtpparseextension = parseextension
        rtpsynctime = synctimewithrtp
        rtpinitialclocktimestamp = initialclocktimestamp
        ' The timer is created disarmed; PassPacket arms it.
        publishtimer = New Threading.Timer(New Threading.TimerCallback(AddressOf publishtimercallback), Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub

    Public Overridable Sub Start()
        ' Transport is tested as a bit flag, so UDP reception starts only when RTPOVERUDP is among
        ' the set bits; otherwise packets must be supplied through PassPacket.
        If (rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            udpsocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            ' Bind and receive-buffer errors are caught and discarded, and the receiver is
            ' attached either way.
            Try
                udpsocket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, rtpudpport))
            Catch ex As Exception
            End Try
            Try
                udpsocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveBuffer, 409600)
            Catch ex As Exception
            End Try
            udpreceiver = New cUDPReceiver(udpsocket)
            AddHandler udpreceiver.Packet, AddressOf PassPacket
        End If
    End Sub

    Public Overridable Sub Close()
        If udpreceiver IsNot Nothing Then
            RemoveHandler udpreceiver.Packet, AddressOf PassPacket
        End If
        If udpsocket IsNot Nothing Then
            udpsocket.Close()
        End If
        ' Taking timerhandle waits out any PassPacket that is re-arming the timer. Setting
        ' publishtimer to Nothing afterwards makes later PassPacket calls skip the re-arm.
        timerhandle.WaitOne()
        publishtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        publishtimer.Dispose()
        publishtimer = Nothing
        timerhandle.Set()
    End Sub

    Protected MustOverride Sub processrtppacket(ByVal packet As cRTPPacket)

    Public Sub PassPacket(ByVal data() As Byte, ByVal datasize As Integer)
        Dim ahead As Boolean
        Dim inseqcycle As Boolean
        Dim rtppacket As cRTPPacket
        Dim jittertimestamp As Long
        Dim jitterdiff As Long

        ' Due packets are flushed before this one is handled, so steady traffic publishes without
        ' waiting for the timer.
        publishpackets()

        ' Once getrealtimestamps has flagged the wrap counter as exhausted, every further packet
        ' is dropped.
        If rtpoutofrange Then
            Exit Sub
        End If

        rtppacket = creatertppacket(data, datasize)
        If rtppacket Is Nothing Then
            Exit Sub
        End If

        rtppacket.timestamp = timer.GetRelativeTimeStamp()

        rtpstathandle.WaitOne()
        ' The first packet sets the high mark, so it validates as ahead by zero in the same cycle
        ' and gets key 65536 + sequence.
        If rtpsequencehigh = -1 Then
            rtpsequencehigh = rtppacket.sequence
        End If
        ' Counted before sequence validation and duplicate checks, so rejected and repeated
        ' packets are included; the jitter below is updated for them as well.
        statrtppacketsreceived += 1
        If Not statrtpjitterinitialized Then
            statrtpjitterinitialized = True
            statrtplastrtptimestamp = rtppacket.rtptimestamp
            ' Receive time converted from 100 ns ticks to RTP clock units; at 90 kHz, one second
            ' (10,000,000 ticks) becomes 90000.
            statrtplastreceivetime = rtppacket.timestamp * (rtptimestampfrequency / 10000000)
        End If
        If True Then
            jittertimestamp = rtppacket.timestamp * (rtptimestampfrequency / 10000000)
            ' Interarrival jitter as in RFC 3550: the receive gap minus the RTP timestamp gap,
            ' smoothed by 1/16. Example: packets stamped 3600 apart that arrive 4000 units apart
            ' give a difference of 400, which moves a jitter of 0 up by 25.
            jitterdiff = (jittertimestamp - statrtplastreceivetime) - (CLng(rtppacket.rtptimestamp) - CLng(statrtplastrtptimestamp))
            If jitterdiff < 0 Then jitterdiff = -jitterdiff
            statrtpjitter += (CDbl(jitterdiff) - statrtpjitter) / 16
            If statrtpjitter < 0 Then statrtpjitter = 0
            ' Clamped to the unsigned 32-bit range so CUInt in GetRTPStatistics cannot overflow.
            If statrtpjitter > &HFFFFFFFFL Then statrtpjitter = &HFFFFFFFFL
            statrtplastrtptimestamp = rtppacket.rtptimestamp
            statrtplastreceivetime = jittertimestamp
        End If
        If issequencevalid(rtppacket.sequence, ahead, inseqcycle) = False Then
            rtpstathandle.Set()
            Exit Sub
        End If

        ' Example: with high 65530 and cycle 1, sequence 5 is ahead in the next cycle, gets key
        ' 2×65536+5, and the cycle then advances. With high 10, sequence 65500 falls in the
        ' previous cycle and gets key 65500.
        If inseqcycle Then
            rtppacket.sequenceex = rtpsequencecycle * 65536 + rtppacket.sequence
        Else
            If ahead Then
                rtppacket.sequenceex = (rtpsequencecycle + 1) * 65536 + rtppacket.sequence
            Else
                rtppacket.sequenceex = (rtpsequencecycle - 1) * 65536 + rtppacket.sequence
            End If
        End If

        ' Tracks the lowest key seen, so late packets from before the first one lower the base for
        ' packetsexpected.
        If statrtpinitialsequenceex = -1 Then
            statrtpinitialsequenceex = rtppacket.sequenceex
        Else
            If rtppacket.sequenceex < statrtpinitialsequenceex Then statrtpinitialsequenceex = rtppacket.sequenceex
        End If

        ' Only packets that are ahead move the high mark, and a wrap-around advances both cycle
        ' counters.
        If ahead Then
            rtpsequencehigh = rtppacket.sequence
            If inseqcycle = False Then
                rtpsequencecycle += 1
                If rtpsequencecycle2 = &HFFFFUS Then
                    rtpsequencecycle2 = 0
                Else
                    rtpsequencecycle2 += 1US
                End If
            End If
        End If
        rtpstathandle.Set()

        packetstorehandle.WaitOne()

        ' Packets at or below the last published key arrived too late for in-order delivery and
        ' are discarded, as are duplicates.
        If rtppacket.sequenceex <= rtpsequenceexpublished Then
            packetstorehandle.Set()
            Exit Sub
        End If

        If packetstorelist.ContainsKey(rtppacket.sequenceex) Then
            packetstorehandle.Set()
            Exit Sub
        End If

        If packetstorelist.Count = RTPMAXPACKETS Then
            packetstorelist.RemoveAt(0)
        End If
        packetstorelist.Add(rtppacket.sequenceex, rtppacket)
        packetstorehandle.Set()

        timerhandle.WaitOne()
        If publishtimer Is Nothing Then
            timerhandle.Set()
            Exit Sub
        Else
            ' One-shot timer pushed back to six thresholds after every stored packet. When the
            ' stream stops, the remaining packets are flushed once that time passes; the re-arm is
            ' skipped after Close.
            publishtimer.Change(rtptimethresholdms * 6, Threading.Timeout.Infinite)
        End If
        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Reads the counters under rtpstathandle so they form one consistent snapshot. Before any
    ''' packet arrives, only isinitialized = False is set.
    ''' </summary>
    Friend Function GetRTPStatistics() As mCommon.cRTPStats
        Dim rtpstat As New mCommon.cRTPStats

        rtpstathandle.WaitOne()
        If rtpsequencehigh = -1 Then
            rtpstat.isinitialized = False
        Else
            rtpstat.isinitialized = True
            rtpstat.packetsreceived = statrtppacketsreceived
            ' The expected count spans from the lowest key to the highest; for example, first key
            ' 65536+100 with cycle 1 and high 199 gives 100. When the lowest key is above 65535,
            ' the reported highest key drops one cycle so the starting cycle counts as zero.
            rtpstat.packetsexpected = rtpsequencecycle * 65536 + rtpsequencehigh - statrtpinitialsequenceex + 1
            If statrtpinitialsequenceex > UInt16.MaxValue Then
                rtpstat.highestsequenceex = (rtpsequencecycle - 1) * 65536 + rtpsequencehigh
            Else
                rtpstat.highestsequenceex = rtpsequencecycle * 65536 + rtpsequencehigh
            End If
            rtpstat.jitter = CUInt(statrtpjitter)
            rtpstat.sequencehigh = rtpsequencehigh
            rtpstat.sequencecycle = rtpsequencecycle2
        End If
        rtpstathandle.Set()

        Return rtpstat
    End Function

    Protected Sub firemediasample(ByVal sample As cSample)
        RaiseEvent MediaSample(sample, rtspstate)
    End Sub

    ''' <summary>
    ''' Maps an RTP timestamp to absolute and relative clock values in 100 ns ticks. Without RTP
    ''' sync it returns the current clock. Otherwise it adds the RTP offset since a stored reference
    ''' to the clock values taken at that reference.
    ''' </summary>
    Protected Sub getrealtimestamps(ByVal rtptimestamp As Long, ByRef absolutetimestamp As Long, ByRef relativetimestamp As Long)
        Dim systemabs As Long
        Dim systemrel As Long
        Dim rtpabs As Long
        Dim rtprel As Long
        Dim rtppacketstamp As Long
        Dim rtptimestampdiff As Long

        systemabs = timer.GetAbsoluteTimeStamp
        systemrel = timer.GetRelativeTimeStamp
        If rtpsynctime = False Then
            absolutetimestamp = systemabs
            relativetimestamp = systemrel
            Exit Sub
        End If

        ' With no initial clock stamp, the reference is renewed when none exists, when the RTP
        ' timestamp moves backward, or after 30 minutes of clock time. An offset above 40 minutes
        ' also renews it, which resets the offset to zero.
        If rtpinitialclocktimestamp = 0 Then
            If rtptimereference = 0 Or rtptimestamp < rtptimereference Then
                rtpabsolutetimereference = timer.GetAbsoluteTimeStamp
                rtprelativetimereference = timer.GetRelativeTimeStamp
                rtptimereference = rtptimestamp
            Else
                If systemrel - rtprelativetimereference > RTPTIMESYNCPERIOD1 Then
                    rtpabsolutetimereference = timer.GetAbsoluteTimeStamp
                    rtprelativetimereference = timer.GetRelativeTimeStamp
                    rtptimereference = rtptimestamp
                End If
            End If
            rtppacketstamp = rtptimestamp
            rtptimestampdiff = rtppacketstamp - rtptimereference
            ' Offset in ticks: at 90 kHz, a difference of 45000 is 0.5 s, which is 5,000,000
            ' ticks.
            rtprel = (rtptimestampdiff / rtptimestampfrequency) * 10000000
            If rtprel > RTPTIMESYNCPERIOD2 Then
                rtpabsolutetimereference = timer.GetAbsoluteTimeStamp
                rtprelativetimereference = timer.GetRelativeTimeStamp
                rtptimereference = rtptimestamp
                rtptimestampdiff = rtppacketstamp - rtptimereference
                rtprel = (rtptimestampdiff / rtptimestampfrequency) * 10000000
            End If
        Else
            ' With an initial clock stamp, the absolute reference is fixed to it, and each
            ' backward step in the RTP timestamp counts as a 32-bit wrap that adds 4294967296 to
            ' later stamps. Reaching 2,000,000,000 wraps sets rtpoutofrange, which stops
            ' PassPacket.
            If rtptimereference = 0 Then
                rtpabsolutetimereference = rtpinitialclocktimestamp
                rtprelativetimereference = timer.GetRelativeTimeStamp
                rtptimereference = rtptimestamp
            Else
                If rtptimestamp < rtptimereference Then
                    rtpoverflow += 1
                    If rtpoverflow = 2000000000 Then
                        rtpoutofrange = True
                    End If
                End If
            End If
            rtppacketstamp = rtptimestamp + rtpoverflow * 4294967296L
            rtptimestampdiff = rtppacketstamp - rtptimereference
            rtprel = (rtptimestampdiff / rtptimestampfrequency) * 10000000
        End If

        rtpabs = rtpabsolutetimereference + rtprel
        rtprel = rtprelativetimereference + rtprel

        absolutetimestamp = rtpabs
        relativetimestamp = rtprel
    End Sub

    ''' <summary>
    ''' Reports through isahead and isinsamecycle where the sequence lies relative to
    ''' rtpsequencehigh; a False result makes PassPacket drop the packet. The caller holds
    ''' rtpstathandle, since it reads the shared high mark.
    ''' </summary>
    Private Function issequencevalid(ByVal sequence As Integer, ByRef isahead As Boolean, ByRef isinsamecycle As Boolean) As Boolean
        ' rtpsequencehigh Sequence Number range is INCLUDED between from sequencehigh-100 to sequencehigh+3000 (OR is true that from sequencehigh to sequencehigh-100 + UInt16.MaxValue(65535) + 1  and/OR from sequencehigh+3000 - UInt16.MaxValue (65535) -1 to sequencehigh) 
        If sequence >= rtpsequencehigh Then
            If sequence - rtpsequencehigh <= RTPMAXSEQAHEAD Then
                isahead = True
                isinsamecycle = True
                Return True
            End If
            If rtpsequencehigh + UInt16.MaxValue + 1 - sequence <= RTPMAXSEQBEHIND Then
                isahead = False
                isinsamecycle = False
                Return True
            End If
        Else
            If rtpsequencehigh - sequence <= RTPMAXSEQBEHIND Then
                isahead = False
                isinsamecycle = True
                Return True
            End If
            If sequence + UInt16.MaxValue + 1 - rtpsequencehigh <= RTPMAXSEQAHEAD Then
                isahead = True
                isinsamecycle = False
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parses the fixed 12-byte RTP header and its optional CSRC list, extension and padding. It
    ''' returns Nothing for any packet that is too short, is not version 2, or has another SSRC or
    ''' payload type.
    ''' </summary>
    Private Function creatertppacket(ByVal data() As Byte, ByVal datasize As Integer) As cRTPPacket
        Dim packet As New cRTPPacket
        Dim byte0 As Byte
        Dim byte1 As Byte
        Dim extensiondata() As Byte

        ' check minimum size
        If datasize < 12 Then
            Return Nothing
        End If

        packet.rtpheaderoffset = 12

        byte0 = data(0)
        byte1 = data(1)

        ' Byte 0 holds the version (2 bits), padding flag, extension flag and CSRC count (4 bits);
        ' byte 1 holds the marker bit and the 7-bit payload type.
        packet.rtpversion = byte0 >> 6
        If packet.rtpversion <> 2 Then
            Return Nothing
        End If

        packet.ispadded = (byte0 >> 5) And &H1
        packet.isextended = (byte0 >> 4) And &H1
        packet.csrccount = (byte0 And &HF)

        packet.ismarked = byte1 >> 7
        packet.payload = byte1 And &H7F

        packet.sequence = cBitPower.FastConvert2(data, 2)
        packet.rtptimestamp = cBitPower.FastConvert4(data, 4)
        packet.ssrc = cBitPower.FastConvert4(data, 8)

        ' The SSRC is latched here, before the payload type check, from the first version-2 packet
        ' of at least 12 bytes.
        If rtpssrcset = False Then
            rtpssrc = packet.ssrc
            rtpssrcset = True
        End If

        If packet.ssrc <> rtpssrc Then
            Return Nothing
        End If

        If packet.payload <> rtppayload Then
            Return Nothing
        End If

        If packet.ispadded Then
            If datasize < 13 Then
                Return Nothing
            End If
            ' The last byte gives the padding length, including itself. A length of zero, or one
            ' larger than what follows the fixed header, rejects the packet.
            packet.padcount = data(datasize - 1)
            If packet.padcount = 0 Or datasize < 12 + packet.padcount Then
                Return Nothing
            End If
        End If

        If packet.csrccount > 0 Then
            packet.rtpheaderoffset += packet.csrccount * 4
            If datasize < packet.rtpheaderoffset + packet.padcount Then
                Return Nothing
            End If
        End If

        If packet.isextended Then
            If datasize < packet.rtpheaderoffset + packet.padcount + 4 Then
                Return Nothing
            End If
            ' The extension header holds a 16-bit profile value, then a length in 32-bit words, so
            ' the body is length × 4 bytes starting 4 bytes later.
            packet.extensionspec = cBitPower.FastConvert2(data, packet.rtpheaderoffset)
            packet.extensionstart = packet.rtpheaderoffset + 4
            packet.extensionsize = cBitPower.FastConvert2(data, packet.rtpheaderoffset + 2) * 4
            If datasize < packet.rtpheaderoffset + packet.padcount + 4 + packet.extensionsize Then
                Return Nothing
            End If
            packet.payloadoffset = packet.rtpheaderoffset + 4 + packet.extensionsize
        Else
            packet.payloadoffset = packet.rtpheaderoffset
        End If

        ' Example: 100 bytes with one CSRC, a 2-word extension and 3 padding bytes give header
        ' offset 16, payload offset 28 and payload size 69.
        packet.payloadsize = datasize - packet.payloadoffset - packet.padcount

        If rtpparseextension And packet.isextended Then
            ' The Extension event receives a copy of the extension body, without its 4-byte
            ' header.
            ReDim extensiondata(packet.extensionsize - 1)
            Buffer.BlockCopy(data, packet.rtpheaderoffset + 4, extensiondata, 0, packet.extensionsize)
            RaiseEvent Extension(extensiondata, packet.extensionsize)
        End If

        ' The datagram is copied, so the caller's buffer can be reused after PassPacket returns.
        ReDim packet.packetdata(datasize - 1)
        Buffer.BlockCopy(data, 0, packet.packetdata, 0, datasize)
        packet.packetdatasize = datasize

        Return packet
    End Function

    Private Sub publishtimercallback(ByVal state As Object)
        publishpackets()
    End Sub

    ''' <summary>
    ''' Hands stored packets to processrtppacket in ascending key order and stops at the first one
    ''' received less than the threshold ago, so a later packet never overtakes a held earlier one.
    ''' With a 200 ms threshold, a packet received 150 ms ago stays. processrtppacket runs while
    ''' packetstorehandle is held, so it must not re-enter this instance's store.
    ''' </summary>
    Private Sub publishpackets()
        Dim rtppacket As cRTPPacket
        Dim packetindex As Integer
        Dim relativeTimestamp As Long

        relativeTimestamp = timer.GetRelativeTimeStamp()

        packetstorehandle.WaitOne()

        For Each packet As KeyValuePair(Of Long, cRTPPacket) In packetstorelist
            rtppacket = packet.Value
            If relativeTimestamp - rtppacket.timestamp < rtptimethreshold100ns Then
                Exit For
            End If
            ' Recorded before processing, so packets that arrive later with a lower or equal key
            ' are rejected in PassPacket.
            rtpsequenceexpublished = rtppacket.sequenceex
            processrtppacket(rtppacket)
            packetindex += 1
        Next

        ' Removed after the loop because the list cannot change during For Each; the published
        ' packets are always the first entries.
        For i As Integer = 0 To packetindex - 1
            packetstorelist.RemoveAt(0)
        Next

        packetstorehandle.Set()
    End Sub

End Class
