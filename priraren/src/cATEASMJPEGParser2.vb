Imports atscommon

Public Class cATEASMJPEGParser2
Inherits cMJPEGParser

Private Const MAXTEXTLENGTH As Integer = 12

Private newsample As cSample
Private headerlines() As String
Private headerbytes() As cBytes
Private headerindex As Integer
Private readtype As Integer
Private readoffset As Integer
Private extractedtext As String
Private extractedvalue As Integer

''' <summary>
''' TCP receiver whose SampleData events are fed into mjpegdatacallback.
''' </summary>
Private serverreceiver As atsnet.cTCPServerReceiver

Public Sub New(ByVal address As String, _
	ByVal username As String, _
	ByVal password As String, _
	ByVal timeout As Integer, _
	ByVal usessl As Integer, _
	ByVal deviceid As Short, _
	ByVal deviceport As Integer, _
	ByVal virtualport As Integer, _
	ByVal timer As atstiming.cTimer)
	MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, virtualport, timer, False, False)
	ReDim headerlines(1)
	ReDim headerbytes(1)
	
	headerlines(0) = "--ateasboundary" & vbCrLf & "Content-Length:" 
	headerbytes(0) = New cBytes
	headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))

	headerlines(1) = vbCrLf
	headerbytes(1) = New cBytes
	headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
End Sub

''' <summary>
''' Call this before Attach, since Attach subscribes only when a receiver is already set.
''' </summary>
Public Sub SetReceiver(ByVal receiver As atsnet.cTCPServerReceiver)
	serverreceiver = receiver
End Sub

Public Overrides Sub Attach()
	' Setting startflag makes the next data callback reset the header state, so a reattached
	' stream starts at a boundary.
	startflag = True
	If Not serverreceiver Is Nothing Then AddHandler serverreceiver.SampleData, AddressOf receiversampledatahandler
End Sub

Public Overrides Sub Detach()
	If Not serverreceiver Is Nothing Then
		' The handler is removed before the receiver is closed. Without a receiver, Detach does
		' nothing.
		RemoveHandler serverreceiver.SampleData, AddressOf receiversampledatahandler
		serverreceiver.Close()
	End If
End Sub

Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, _
		ByVal resolutionheight As Integer, _
		ByVal framerate As Integer, _
		ByVal compression As Integer, _
		ByVal rotation As Integer)
	' Resolution, frame rate, compression and rotation have no effect here; page1 is simply
	' cleared.
	page1 = ""
End Sub

Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
	Dim ch As String
	Dim readsize As Integer, i As Integer, readedsofar As Integer

	If startflag Then
		startflag = False
		headerindex = 0
		readtype = 0
		readoffset = 0
		extractedtext = ""
	End If

	Do 
	Select Case readtype
		Case 0				
			' Matching may stop partway through a header line when the buffer ends. readoffset
			' then records how far it got.
			readsize = headerbytes(headerindex).bytes.Length - readoffset
			If datasize - readedsofar < readsize Then readsize = datasize - readedsofar

			For i=0 To readsize - 1
				If data(readedsofar + i) <> headerbytes(headerindex).bytes(readoffset + i) Then
					parseerror = True
					Exit Sub
				End If
			Next

			readedsofar = readedsofar + readsize
			readoffset = readoffset + readsize
			' After the boundary line, the length text is read next. After the CRLF, the body is
			' read next.
			If readoffset = headerbytes(headerindex).bytes.Length Then
				If headerindex = 0 Then
					readoffset = 0
					readtype = 1
				End If
				If headerindex = 1 Then
					readoffset = 0
					readtype = 2
				End If
			End If

		Case 1
			readsize = datasize - readedsofar
			For i = 0 To readsize - 1
				' Each byte becomes one character through Chr, so the length digits are read one
				' byte per character.
				ch = Chr(data(readedsofar))
				readoffset = readoffset + 1
				readedsofar = readedsofar + 1

				If readoffset = 13 AndAlso ch <> vbCr Then
					parseerror = True
					Exit Sub
				End If

				If ch = vbCr Then
					If Not cCommon.ParseValue(extractedtext.Trim, extractedvalue) Then
						parseerror = true
						Exit Sub
					End If
					extractedtext = ""

					' A length outside 1 to 20 MiB is treated as a corrupt header and stops
					' parsing with parseerror set.
					If extractedvalue < 1 Or extractedvalue > 1024* 1024 * 20 Then
						parseerror = True
						Exit Sub
					End If


					' The sample and its full buffer are allocated as soon as the length is known,
					' before any body bytes arrive.
					createsample()

					readoffset = 0
					readtype = 0
					headerindex = 1
					' The CR is handed back so that case 0 can check it as the start of the CRLF
					' line.
					readedsofar = readedsofar - 1

					Exit For
				Else
					extractedtext = extractedtext & ch
				End If
			Next i

		Case 2 'data
			readsize = extractedvalue - readoffset
			If datasize - readedsofar < readsize Then readsize = datasize - readedsofar
			' Only as much of the body as this buffer holds is copied; the remainder is taken from
			' later callbacks.
			Buffer.BlockCopy(data, readedsofar, newsample.samplebuffer, readoffset + 28, readsize)
			readoffset = readoffset + readsize
			readedsofar = readedsofar + readsize

			If readoffset = extractedvalue Then
				firesample(deviceid, newsample)
				readoffset = 0
				readtype = 0
				headerindex = 0
			End If
	End Select
	Loop While Not readedsofar = datasize
End Sub

''' <summary>
''' Builds a new sample sized for extractedvalue body bytes behind a 28-byte header, and replaces
''' any previous newsample.
''' </summary>
Private Sub createsample()
	newsample = New cSample
	newsample.deviceid = deviceid
	newsample.absolutetimestamp = timer.GetAbsoluteTimeStamp
	newsample.relativetimestamp = timer.GetRelativeTimeStamp
	newsample.size = 28 + extractedvalue
	newsample.mediatype = MediaTypeEnum.Video
	newsample.mediasubtype = VideoSubTypeEnum.JPEG
	newsample.specialdatasize = newsample.size
	newsample.specialvideokeyframe = True
	ReDim newsample.samplebuffer(newsample.size - 1)
	With newsample
		' Same 28-byte header as the other ATEAS parser: marker bytes 0xCC 0xCC, the short 1, the
		' device id, the absolute time stamp, the size and the relative time stamp. Bytes 26-27
		' stay zero.
		.samplebuffer(0) = &HCC
		.samplebuffer(1) = &HCC
		Buffer.BlockCopy(BitConverter.GetBytes(CShort(1)), 0, .samplebuffer, 2, 2)
		Buffer.BlockCopy(BitConverter.GetBytes(.deviceid), 0, .samplebuffer, 4, 2)
		Buffer.BlockCopy(BitConverter.GetBytes(.absolutetimestamp), 0, .samplebuffer, 6, 8)
		Buffer.BlockCopy(BitConverter.GetBytes(.size), 0, .samplebuffer, 14, 4)
		Buffer.BlockCopy(BitConverter.GetBytes(.relativetimestamp), 0, .samplebuffer, 18, 8)
	End With
End Sub

Private Sub receiversampledatahandler(ByVal context As Integer, ByVal data() As Byte, ByVal datasize As Integer)
	' The context argument is dropped, so every receiver event feeds the same parser state.
	mjpegdatacallback(data, datasize)
End Sub

Private Class cBytes
	Public bytes() As Byte
End Class
End Class
