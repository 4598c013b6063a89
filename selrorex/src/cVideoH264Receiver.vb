' Receives H.264 video over RTP by extending cRTPReceiver and turning each packet's payload back
' into NAL units. The unit type is taken from the low five bits of the first payload byte. Types 1
' to 23 go whole to processcompactnalu, aggregation packets of type 24 are split into their inner
' units, and fragmentation units of type 28 are collected across packets in fragmentlist and then
' passed to processfragmentednalu. fragmentexpectingnewframe carries state between packets: while
' it is true, only a start fragment can begin collecting.
Imports atscommon

Partial Public Class cVideoH264Receiver
	Inherits cRTPReceiver
	Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
	Private Const PAYLOADMINSIZE As Integer = 0
	''' <summary>
	''' Payloads larger than 10 MiB are dropped, and a fragmented unit may grow to twice this size.
	''' </summary>
	Private Const PAYLOADMAXSIZE As Integer = 10 * 1024 * 1024
	''' <summary>
	''' Masks the low five bits of a NAL header, which hold the unit type; the upper three bits (the
	''' forbidden bit and NRI in H.264) stay in the indicator.
	''' </summary>
	Private Const NALUBITS As Integer = 31 '11111
	Private Const MAXNALUNITS As Integer = 5
	Private accnalulist As New List(Of Byte())
	Private accnalusize As Integer
	Private configurationdata() As Byte
	Private configurationdatasize As Integer
	Private mediatypedata() As Byte
	Private mediatypedatasize As Integer
	Private videowidth As Integer
	Private videoheight As Integer
	Private h264packetization As Integer
	Private sample As cSample
	Enum NALUType
		NALUTRESERVED = 0
		NALUTSLICE = 1
		NALUTDPA = 2
		NALUTDPB = 3
		NALUTDPC = 4
		NALUTIDRSLICE = 5
		NALUTSEI = 6
		NALUTSPS = 7
		NALUTPPS = 8
		NALUTPD = 9
		NALUTFD = 10
		NALUSTAPA = 24
		NALUSTAPB = 25
		NALUMTAP16 = 26
		NALUMTAP24 = 27
		NALUFUA = 28
		NALUFUB = 29
	End Enum
	''' <summary>
	''' Holds whole packets. The userdata1 and userdata2 fields of each packet record where its
	''' fragment data starts and how long it is.
	''' </summary>
	Private fragmentlist As New List(Of cRTPReceiver.cRTPPacket)
	Private fragmenttotalsize As Integer
	Private fragmentexpectingnewframe As Boolean
	''' <summary>
	''' The extended sequence number that the next continuation fragment must carry.
	''' </summary>
	Private fragmentexpectedsequenceex As Long
	Private actualabsolutetimestamp As Long
	Private actualrelativetimestamp As Long
	Private actualindicator As Byte
	Private actualnalu As NALUType
	Public Sub New(ByVal state As cRTSPState, _
		ByVal ssrc As String, _
		ByVal transport As RTPTransport, _
		ByVal timer As atstiming.cTimer, _
		ByVal udpport As Integer, _
		ByVal dynamicpayload As Integer, _
		ByVal configuration() As Byte, _
		ByVal configurationsize As Integer, _
		ByVal width As Integer, _
		ByVal height As Integer, _
		ByVal packetization As Integer, _
		ByVal parseextension As Boolean, _
		ByVal initialclocktimestamp As Long)
		' Passes the 90 kHz H.264 clock and this receiver's payload type to the base receiver.
		MyBase.New(state, ssrc, dynamicpayload, transport, timer, udpport, 20, PAYLOADDEFAULTRTPFREQUENCY, parseextension, True, initialclocktimestamp)
		videowidth = width
		videoheight = height
		configurationdatasize = configurationsize
		configurationdata = configuration
		h264packetization = packetization
		' The media type description is built once, from the width and height given here.
		mediatypedatasize = cCommon.CreateShortMediaTypeData(mediatypedata, VideoTypeEnum.h264, videowidth, videoheight)
		' Starting as true means the first fragmented unit is accepted only from its start
		' fragment.
		fragmentexpectingnewframe = True
	End Sub
	Protected Overrides Sub processrtppacket(ByVal packet As cRTPPacket)
		Dim payloadindex As Integer
		Dim indicator As Byte
		Dim nalu As NALUType
		' Empty and oversized payloads return here, before the check below, so any partly
		' collected fragmented unit is kept.
		If packet.payloadsize = 0 Then Exit Sub
		If packet.payloadsize > PAYLOADMAXSIZE Then Exit Sub
		payloadindex = packet.payloadoffset
		indicator = packet.packetdata(payloadindex)
		' Example: indicator 0x7C gives 0x7C And 31 = 28, a fragmentation unit, while 0x65 gives
		' 5, an IDR slice.
		nalu = indicator And NALUBITS
		' Any packet that is not a fragmentation unit abandons a partly collected fragmented unit,
		' so collection must begin again at a start fragment.
		If nalu <> NALUType.NALUFUA Then fragmentexpectingnewframe = True
		Select Case nalu
			' The payload is one complete NAL unit. The offset points at its header byte, and the
			' size covers the whole payload.
			Case Is = NALUType.NALUTSLICE, _
				NALUType.NALUTDPA, _
				NALUType.NALUTDPB, _
				NALUType.NALUTDPC, _
				NALUType.NALUTIDRSLICE, _
				NALUType.NALUTSEI, _
				NALUType.NALUTSPS, _
				NALUType.NALUTPPS, _
				NALUType.NALUTPD, _
				NALUType.NALUTFD, _
				11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23
				'single nalu constitutes a frame
				processcompactnalu(nalu, packet.packetdata, payloadindex, packet.payloadsize, packet.rtptimestamp)
			' These types are dropped without any processing.
			Case Is = NALUType.NALUTRESERVED, _
				NALUType.NALUSTAPB, _
				NALUType.NALUMTAP16, _
				NALUType.NALUMTAP24, _
				NALUType.NALUFUB
			Case Is = NALUType.NALUSTAPA
				' Skips the aggregation header byte. Each inner unit that follows is a two-byte
				' size and then the unit's bytes.
				payloadindex += 1
				Do
					Dim nalusize As Integer
					Dim innernalu As NALUType
					' Stops if fewer than two bytes remain for the size field.
					If packet.payloadsize < payloadindex - packet.payloadoffset + 2 Then Exit Sub
					nalusize = cBitPower.FastConvert2(packet.packetdata, payloadindex)
					payloadindex += 2
					If nalusize = 0 Then Exit Sub
					' A zero size, or a size that runs past the payload end, stops parsing. Inner
					' units already handed on stay processed.
					If packet.payloadsize < payloadindex - packet.payloadoffset + nalusize Then Exit Sub
					indicator = packet.packetdata(payloadindex)
					innernalu = indicator And NALUBITS
					' An inner type outside 1 to 23 ends parsing of the rest of the packet.
					If innernalu >= 1 And innernalu <= 23 Then
						processcompactnalu(innernalu, packet.packetdata, payloadindex, nalusize, packet.rtptimestamp)
					Else
						Exit Sub
					End If
					payloadindex += nalusize
				Loop While payloadindex <> packet.payloadoffset + packet.payloadsize
			Case Is = NALUType.NALUFUA
				Dim endbit As Boolean
				' Both the fragmentation indicator and the fragmentation header byte must be
				' present.
				If packet.payloadsize < payloadindex - packet.payloadoffset + 2 Then fragmentexpectingnewframe = True : Exit Sub
				Dim fragindicator As Byte
				Dim fragheader As Byte
				Dim startbit As Boolean
				Dim fragnalu As NALUType
				fragindicator = packet.packetdata(payloadindex)
				fragheader = packet.packetdata(payloadindex + 1)
				payloadindex += 2
				' The start flag is bit 7 and the end flag is bit 6. Example: header 0x85 has
				' start set, end clear and type 5.
				startbit = (fragheader >> 7) = 1
				endbit = ((fragheader >> 6) And 1) = 1
				fragnalu = fragheader And NALUBITS
				If startbit And endbit Then
					'skip invalid startbit & endbit, continue because expectingnewframe is true
					fragmentexpectingnewframe = True
					Exit Sub
				End If
				If fragnalu < 1 Or fragnalu > 23 Then fragmentexpectingnewframe = True : Exit Sub
				' A continuation fragment that arrives with no unit in progress is dropped.
				If fragmentexpectingnewframe And (Not startbit) Then Exit Sub
				If startbit Then
					' The timestamps of the start fragment are used for the whole reassembled
					' unit.
					getrealtimestamps(packet.rtptimestamp, actualabsolutetimestamp, actualrelativetimestamp)
					fragmentlist.Clear()
					fragmenttotalsize = 0
					actualindicator = fragindicator
					actualnalu = fragnalu
					fragmentexpectingnewframe = False
					fragmentexpectedsequenceex = packet.sequenceex + 1
				Else
					'subsequent fragmented nalus must have same indicator, nalutype and subsequent sequence number
					If actualindicator <> fragindicator Then fragmentexpectingnewframe = True : Exit Sub
					If actualnalu <> fragnalu Then fragmentexpectingnewframe = True : Exit Sub
					' A gap in the sequence, such as a start at 100 followed by 102, drops the
					' partial unit.
					If packet.sequenceex <> fragmentexpectedsequenceex Then fragmentexpectingnewframe = True : Exit Sub
					fragmentexpectedsequenceex = packet.sequenceex + 1
				End If
				' userdata1 is where the fragment data begins, after the two fragmentation bytes,
				' and userdata2 is the length of that data.
				packet.userdata1 = payloadindex
				packet.userdata2 = packet.payloadsize - (payloadindex - packet.payloadoffset) 'size of payload without indicators
				fragmenttotalsize += packet.userdata2
				' The combined fragment data may not exceed 20 MiB; past that the unit is
				' abandoned.
				If fragmenttotalsize > 2 * PAYLOADMAXSIZE Then fragmentexpectingnewframe = True : Exit Sub
				fragmentlist.Add(packet) 'nalus are added so all share the same timestamp
				If endbit Then
					' A unit that ends with no collected data is dropped.
					If fragmenttotalsize = 0 Then fragmentexpectingnewframe = True : Exit Sub
					processfragmentednalu()
					' Resets after delivery, so the next fragmented unit needs its own start
					' fragment.
					fragmentexpectingnewframe = True
				End If
			' Within the five-bit range only types 30 and 31 reach this branch.
			Case Else
				'everythine else considered reserved
		End Select
	End Sub
End Class
