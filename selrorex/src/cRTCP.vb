Imports atscommon.cCommon
Imports atscommon.cBitPower
Imports atscommon.mCommon
Imports atscomm.cConvert

Imports atstiming

Imports System.Text
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Parses RTCP compound packets from a single remote source and sends a receiver report with an
''' SDES CNAME on a randomized timer. Over UDP it owns the socket; otherwise reports leave through
''' ReportPacket.
''' </summary>
Public Class cRTCP

  Private Class cRTCPPacket
    'shared variables
    Public rtpversion As Integer
    Public ispadded As Boolean
    Public padcount As Integer
    Public count As Integer
    Public packettype As RTCPPacketType
    Public length4 As Integer
    Public bytelength As Integer
    'sender and receiver report
    Public ssrc As UInteger
    'sender report
    Public srntptimestamp1 As UInteger
    Public srntptimestamp2 As UInteger
    Public srntptimestampcompact As UInteger
    Public srrtptimestamp As UInteger
    Public srpacketcount As UInteger
    Public sroctetcount As UInteger
    'source description
    Public sdesitems As New List(Of cSDESItem)
    Public sdescname As cSDESItem
    'timestamp
    Public timestamp As Long
  End Class

  Private Class cSDESItem
    Public type As SDESEnum
    Public length As Integer
    Public text As String
  End Class

  Private Enum RTCPPacketType
    SENDERREPORT = 200
    RECEIVERREPORT = 201
    SOURCEDES = 202
  End Enum

  Private Enum SDESEnum
    CNAME = 1
    UNAME = 2
    EMAIL = 3
    PHONE = 4
    LOC = 5
    TOOL = 6
    NOTE = 7
    PRIV = 8
  End Enum

  'these 2 values represent compliance with section 6.3.1 of RFC3550
  Private Const REPORTINTERVAL1 As Integer = 2500 'millisecond value approximately equal to half of the minimum interval of 5 seconds
  Private Const REPORTINTERVAL2 As Integer = 5000 'millisecond value approximately equal to the minimum interval of 5 seconds

  Private rtspstate As cRTSPState
  ''' <summary>
  ''' This comes from the constructor or from the first accepted packet, after which packets with
  ''' any other SSRC are rejected.
  ''' </summary>
  Private rtpssrc As UInteger
  Private rtpssrcset As Boolean
  Private rtspourssrc As UInteger
  Private rtspcnamebytes As Byte()
  Private rtspcnamesize As Integer

  Private transporttype As RTPTransport
  Private rtcpudpclientport As Integer
  Private rtcpremoteaddress As IPAddress
  Private rtcpudpserverport As Integer

  Private timer As cTimer
  Private rtpreceiver As cRTPReceiver
  Private udpreceiver As cUDPReceiver
  Private udpsender As cUDPSender

  Private srreceived As Boolean
  Private srlastpackettimestamp As UInteger
  ''' <summary>
  ''' -1 means no sender report has arrived yet, and DLSR is then sent as 0.
  ''' </summary>
  Private srlastreceivetimestamp As Long = -1
  Private sendersdescname As String
  ''' <summary>
  ''' Serializes parsing against report building, because both use the sender report fields and
  ''' the statistics counters.
  ''' </summary>
  Private rtcphandle As New Threading.AutoResetEvent(True)

  Public Event ReportPacket(ByVal rtspstate As cRTSPState, ByVal data() As Byte, ByVal datasize As Integer)
  Private timerhandle As New Threading.AutoResetEvent(True)
  Private statrtplastpacketsreceived As Long
  Private statrtplastpacketsexpected As Long
  Private rtcptimer As Threading.Timer

  Private udpsocket As Socket

  Public Sub New(ByVal rtspstate As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal timer As cTimer, ByVal rtpreceiver As cRTPReceiver, ByVal udpclientport As Integer, ByVal remoteaddress As IPAddress, ByVal udpserverport As Integer, ByVal serverid As Short)

    Dim ssrcbytes(3) As Byte

    Me.rtspstate = rtspstate
    ' The string is read as 8 hex digits, two per byte, and a shorter non-empty string makes
    ' Substring throw. An empty string leaves the SSRC to the first accepted packet.
    If ssrc <> String.Empty Then
      For i As Integer = 0 To 3
        ssrcbytes(i) = FromHex(ssrc.Substring(i * 2, 2), 0)
      Next
      rtpssrc = FastConvert4(ssrcbytes, 0)
      rtpssrcset = True
    End If

    transporttype = transport
    Me.timer = timer
    Me.rtpreceiver = rtpreceiver
    rtcpudpclientport = udpclientport
    rtcpremoteaddress = remoteaddress
    rtcpudpserverport = udpserverport

    If (transporttype And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then

      udpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
      Try
        udpsocket.Bind(New IPEndPoint(IPAddress.Any, udpclientport))
        udpsocket.Connect(New IPEndPoint(remoteaddress, udpserverport))
      Catch ex As System.Exception
        'as in the case of the rtp udp socket, this is a temporary solution for simultaneous instances that bind to the same rtcp client udp port
      End Try
      udpreceiver = New cUDPReceiver(udpsocket)
      AddHandler udpreceiver.Packet, AddressOf PassCompoundPacket

      If rtcpudpserverport > 0 Then udpsender = New cUDPSender(udpsocket)

    End If

    ' Seeds Rnd before the SSRC and the report intervals are drawn.
    Randomize()
    rtspourssrc = getssrc()

    ' serverid is padded to three digits, so 7 becomes "007". The CNAME length is sent in one
    ' byte, so the name must stay under 256 bytes.
    Dim teascname As String = "NORTEVIO@SERVER" & atscomm.cConvert.ToString(serverid).PadLeft(3, "0"c)
    rtspcnamebytes = Encoding.UTF8.GetBytes(teascname)
    rtspcnamesize = rtspcnamebytes.Length

    ' The first report comes after 1250 to 3750 ms. The timer is one-shot and is re-armed by its
    ' callback.
    rtcptimer = New Threading.Timer(AddressOf rtcptimercallback, Nothing, calculatereportinterval(True), -1)

  End Sub

  Public Sub Close()

    ' Incoming packets are stopped first. The timer is then set to Nothing under timerhandle, so
    ' a callback already running does not re-arm it.
    If Not (udpreceiver Is Nothing) Then RemoveHandler udpreceiver.Packet, AddressOf PassCompoundPacket
    If Not (udpsocket Is Nothing) Then udpsocket.Close()

    timerhandle.WaitOne()

    rtcptimer.Change(-1, -1)
    rtcptimer.Dispose()
    rtcptimer = Nothing

    timerhandle.Set()

  End Sub

  ''' <summary>
  ''' Parsing stops at the first packet creatertcppacket rejects, receiver reports included, so
  ''' any later packets in the same datagram are skipped.
  ''' </summary>
  Public Sub PassCompoundPacket(ByVal data() As Byte, ByVal datasize As Integer)

    rtcphandle.WaitOne()

    Dim offset As Integer
    Do

      Dim rtcppacket As cRTCPPacket = creatertcppacket(data, offset, datasize)
      If rtcppacket Is Nothing Then Exit Do
      rtcppacket.timestamp = timer.GetRelativeTimeStamp()

      If rtcppacket.packettype = RTCPPacketType.SENDERREPORT Then
        srreceived = True
        srlastpackettimestamp = rtcppacket.srntptimestampcompact
        srlastreceivetimestamp = rtcppacket.timestamp
      End If
      If rtcppacket.packettype = RTCPPacketType.SOURCEDES AndAlso rtcppacket.sdescname IsNot Nothing Then sendersdescname = rtcppacket.sdescname.text

      offset += rtcppacket.bytelength

    Loop Until offset = datasize

    rtcphandle.Set()

  End Sub

  Private Function creatertcppacket(ByVal data() As Byte, ByVal dataoffset As Integer, ByVal datasize As Integer) As cRTCPPacket

    Dim packet As New cRTCPPacket

    If datasize - dataoffset < 8 Then Return Nothing
    Dim dataoctet0 As Byte = data(dataoffset + 0)
    Dim dataoctet1 As Byte = data(dataoffset + 1)

    'rtp version
    packet.rtpversion = CType(dataoctet0 >> 6, Byte)
    If packet.rtpversion <> 2 Then Return Nothing

    'pad
    packet.ispadded = ((CType(dataoctet0 >> 5, Byte) And CType(&H1, Byte)) = &H1)
    ' Only the first packet is checked for padding and type; later packets may be padded.
    If dataoffset = 0 And packet.ispadded Then Return Nothing

    'count
    packet.count = dataoctet0 And &H1F

    'packet type
    packet.packettype = CType(dataoctet1, RTCPPacketType)
    If dataoffset = 0 And packet.packettype <> RTCPPacketType.SENDERREPORT And packet.packettype <> RTCPPacketType.RECEIVERREPORT Then Return Nothing

    'length
    packet.length4 = FastConvert2(data, dataoffset + 2)
    ' The length field counts 32-bit words minus one, so 6 means 28 bytes.
    packet.bytelength = (packet.length4 + 1) * 4
    If datasize - dataoffset < packet.bytelength Then Return Nothing
    If packet.ispadded Then
      packet.padcount = CType(data(dataoffset + packet.bytelength - 1), Integer)
      If packet.padcount = 0 Then Return Nothing
    End If

    'ssrc for sr and rr, others later
    packet.ssrc = FastConvert4(data, dataoffset + 4)
    'for simplicity this program only parses one stream at a time into its content description items
    'correct version 1 compliant programs would parse them all
    'so, set the remote ssrc here to the ssrc of the first (sender report packet) (made sure in next line)
    'and check whether the subsequent report packets carry the same ssrc (all subsequent packets, sender or receiver reports), and any other packet types as well
    'if (the same ssrc) is not (always) present then just ignore the packet
    If rtpssrcset = False Then rtpssrc = packet.ssrc : rtpssrcset = True
    If packet.ssrc <> rtpssrc Then Return Nothing

    Select Case packet.packettype

      Case RTCPPacketType.SENDERREPORT

        'cannot be without rr count, so cannot consist of sender report alone - error if so
        If packet.bytelength - packet.padcount - 8 < 20 Then Return Nothing
        'sender report
        packet.srntptimestamp1 = FastConvert4(data, dataoffset + 8)
        packet.srntptimestamp2 = FastConvert4(data, dataoffset + 12)
        packet.srrtptimestamp = FastConvert4(data, dataoffset + 16)
        packet.srpacketcount = FastConvert4(data, dataoffset + 20)
        packet.sroctetcount = FastConvert4(data, dataoffset + 24)
        ' Bytes 10 to 13 are the middle 32 bits of the NTP timestamp held in bytes 8 to 15.
        packet.srntptimestampcompact = FastConvert4(data, dataoffset + 10)

      Case RTCPPacketType.SOURCEDES

        ' Only the first chunk is read. Its SSRC sits at offset 4, so items start at offset 8
        ' and end at a zero type byte.
        If packet.count = 0 Then Return Nothing 'no source count error
        Dim offset As Integer = 8
        Do
          If packet.bytelength - packet.padcount < offset + 1 Then Return Nothing
          Dim type As Integer = data(dataoffset + offset + 0)
          'endmark
          If type = 0 Then Exit Do
          If packet.bytelength - packet.padcount < offset + 2 Then Return Nothing
          Dim length As Integer = data(dataoffset + offset + 1)
          ' One byte past the item must remain for the next type or the end mark, so a 5-byte
          ' item at offset 8 needs 16 content bytes.
          If packet.bytelength - packet.padcount < offset + 2 + length + 1 Then Return Nothing
          Dim sditem As New cSDESItem
          sditem.type = CType(type, SDESEnum)
          sditem.length = length
          sditem.text = Encoding.UTF8.GetString(data, dataoffset + offset + 2, length)
          packet.sdesitems.Add(sditem)
          If sditem.type = SDESEnum.CNAME Then packet.sdescname = sditem
          offset += 2 + length
        Loop

      Case RTCPPacketType.RECEIVERREPORT
        'this type of packet is currently ignored when used by itself (ie, without any first packet), because rtcp-behavior version 0
        'does not require a stream to be sessioned which necessitates (alone) a first packet without an initial sender report,
        'by this client
        Return Nothing

      Case Else
        'invalid packet type (if any other)
        Return Nothing

    End Select

    Return packet

  End Function

  ''' <summary>
  ''' Returns Nothing, and nothing is sent, while the remote SSRC is unknown, the statistics are
  ''' uninitialized, or no packet has arrived since the last report. The interval counters advance
  ''' only when a report is built.
  ''' </summary>
  Private Function createcompoundreportpacket(ByRef packetsize As Integer) As Byte()

    If rtpssrcset = False Then Return Nothing

    'minimum size is sender report and cname of sdes (receiver report is optional if no packet has been received yet)
    'byte length variable positions

    'receiver report
    '   0      0x81
    '   1      0xc9
    '2- 3      length
    '4- 7      our ssrc
    '8-11      packet loss
    '12        fraction lost
    '13-15     cumulative number of packets lost
    '16-19     highest extended sequence number
    '20-23     jitter
    '24-27     last sr packet timestamp
    '28-31     delay since last sr packet

    'sender description (for cname)
    '   0      0x81
    '   1      0xca
    '2- 3      length
    '4- 7      our ssrc
    '   8      0x01
    '   9      cname size
    '10-14+    cname string
    '15+       padcount with ending 0x00 value

    'padding is extended to 4 bytes if minimum length requires (and which it normally does not)
    ' - therefore the size includes padding (end value 0 with padcount value for each excess 0 (end value)

    Dim padcount As Integer
    Dim packetsize4 As Integer = 4 * 8

    'add up bytes for cname essentials
    packetsize4 += 10 + rtspcnamesize + 1

    ' The size is rounded up to whole words: an 18-byte CNAME gives 32 + 10 + 18 + 1 = 61,
    ' padded to 64. The extra zeros extend the SDES end mark, and the padding bit stays clear.
    padcount = packetsize4 Mod 4
    If padcount > 0 Then packetsize4 += 4 - padcount

    packetsize = packetsize4
    Dim packet(packetsize - 1) As Byte

    'receiver report
    Dim byte0 As Byte = CType(Val("&H81"), Byte)
    packet(0) = byte0 'ver and rc
    packet(1) = CType(201, Byte) 'pt
    FastConvertBack2(packet, 2, 7) 'length
    FastConvertBack4(packet, 4, rtspourssrc) 'our ssrc
    ' Bytes 8 to 11 carry the SSRC of the source being reported on.
    FastConvertBack4(packet, 8, rtpssrc) 'packet loss

    Dim statsint As cRTPStats = rtpreceiver.GetRTPStatistics()
    If statsint.isinitialized = False Then Return Nothing
    If statsint.packetsreceived - statrtplastpacketsreceived = 0 Then Return Nothing

    ' Cumulative loss is clamped to a signed 24-bit range and masked, so -1 is sent as 0xFFFFFF.
    ' Byte 12 is overwritten later with the fraction lost, so that write must stay after this
    ' one.
    Dim statpacketsexpected As Long = statsint.packetsexpected - statsint.packetsreceived
    If statpacketsexpected > 8388607 Then statpacketsexpected = 8388607
    If statpacketsexpected < -8388608 Then statpacketsexpected = -8388608
    Dim statcumulativepacketloss As UInteger = CType(statpacketsexpected And 16777215L, UInteger)

    FastConvertBack4(packet, 12, statcumulativepacketloss) '12-13-14-15
    Dim statpacketsreceived As Long = statsint.packetsreceived - statrtplastpacketsreceived
    Dim statpacketsexpecteddelta As Long = statsint.packetsexpected - statrtplastpacketsexpected
    statrtplastpacketsreceived = statsint.packetsreceived
    statrtplastpacketsexpected = statsint.packetsexpected
    ' Fraction lost is lost times 256 divided by expected over this interval: 5 lost of 100
    ' gives 12.8, rounded to 13. A negative loss gives 0, and the 2^55 - 1 limit keeps the shift
    ' within Long.
    Dim statpacketslost As Long = statpacketsexpecteddelta - statpacketsreceived
    Dim statfractionlost As Long
    If statpacketsexpecteddelta = 0 Or statpacketslost <= 0 Then
      statfractionlost = 0
    ElseIf statpacketslost > 36028797018963967 Then
      statfractionlost = 255
    Else
      statfractionlost = CType((statpacketslost << 8) / statpacketsexpecteddelta, Long)
      If statfractionlost < 0 Then statfractionlost = 0
      If statfractionlost > 255 Then statfractionlost = 255
    End If

    packet(12) = CType(statfractionlost, Byte)
    Dim statextsequencenumber As UInteger
    ' The low 16 bits hold the clamped highest sequence number and the high 16 bits the cycle
    ' count, so cycle 2 and sequence 100 give 131172.
    If statsint.sequencehigh < 0 Then
      statextsequencenumber = 0
    ElseIf statsint.sequencehigh > 65535 Then
      statextsequencenumber = 65535
    Else
      statextsequencenumber = CType(statsint.sequencehigh, UInteger)
    End If
    statextsequencenumber = statextsequencenumber Or (CType(statsint.sequencecycle, UInteger) << 16)

    FastConvertBack4(packet, 16, statextsequencenumber) '16-17-18-19
    FastConvertBack4(packet, 20, statsint.jitter) 'jitter, 20-21-22-23
    FastConvertBack4(packet, 24, srlastpackettimestamp) 'lsr, 24-25-26-27

    Dim dlsrtimestamp As UInteger
    If srlastreceivetimestamp = -1 Then
      dlsrtimestamp = 0
    Else
      Dim tssecfraction As Long = timer.GetRelativeTimeStamp() - srlastreceivetimestamp
      ' DLSR is in 1/65536 seconds: 0.5 s, which is 5,000,000 units, gives 32768.
      Dim dlsrcompact As Long = CType(tssecfraction / 10000000 * 65536, Long)
      If dlsrcompact < 0 Then dlsrcompact = 0
      If dlsrcompact > 4294967295L Then dlsrcompact = 4294967295L
      dlsrtimestamp = CType(dlsrcompact, UInteger) 'dlsr, 28-29-30-31
    End If
    FastConvertBack4(packet, 28, dlsrtimestamp)

    packet(8 * 4 + 0) = byte0
    packet(8 * 4 + 1) = CType(202, Byte)
    ' The SDES length is in words minus one, so a 64-byte total gives 32 / 4 - 1 = 7.
    FastConvertBack2(packet, 8 * 4 + 2, CType((packetsize - 8 * 4) / 4 - 1, Integer))
    FastConvertBack4(packet, 8 * 4 + 4, rtspourssrc)
    packet(8 * 4 + 8) = CType(1, Byte)
    packet(8 * 4 + 9) = CType(rtspcnamesize, Byte)
    Buffer.BlockCopy(rtspcnamebytes, 0, packet, 8 * 4 + 10, rtspcnamesize)
    For i As Integer = 8 * 4 + 10 + rtspcnamesize To packetsize - 1
      packet(i) = CType(0, Byte)
    Next

    Return packet

  End Function

  Private Sub rtcptimercallback(ByVal state As Object)

    rtcphandle.WaitOne()
    Dim reportpacketsize As Integer
    Dim reportpacket() As Byte = createcompoundreportpacket(reportpacketsize)
    rtcphandle.Set()

    ' Sending happens after rtcphandle is released.
    If reportpacket Is Nothing Then
      'ok. (check probably not necessary)
    ElseIf (transporttype And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
      If rtcpudpserverport <> 0 Then udpsender.SendPacket(reportpacket, reportpacketsize)
    Else
      RaiseEvent ReportPacket(rtspstate, reportpacket, reportpacketsize)
    End If

    timerhandle.WaitOne()

    ' Nothing here means Close has run, and the timer must not be re-armed.
    If rtcptimer Is Nothing Then
      timerhandle.Set()
      Exit Sub
    End If

    rtcptimer.Change(calculatereportinterval(False), -1)

    timerhandle.Set()

  End Sub

  Private Function calculatereportinterval(ByVal starting As Boolean) As Integer

    Dim interval As Integer
    If starting = True Then
      interval = REPORTINTERVAL1 'start faster
    Else
      interval = REPORTINTERVAL2
    End If

    ' Rnd is in [0, 1), so the factor runs from 0.5 to 1.5, and a 5000 ms base gives 2500 to
    ' 7499 ms.
    Dim r As Single = Rnd() + 0.5F
    Dim d As Integer = CType(interval * r, Integer)

    Return d

  End Function

  Private Function getssrc() As UInteger
    'generates values of 1 to 2^32-1, to prevent zero values, which may be invalid input for Prism one-way DMO's
    Return CType(Int(CSng(2 ^ 32) * Rnd() + 1.0F), UInteger)
  End Function

End Class
