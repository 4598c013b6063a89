' Reads audio from a network camera over HTTP in two steps. First, page1 returns text containing a
' UID line; audiodatacallback collects it, builds page2 from basepage plus the UID and reconnects.
' The audio stream is a multipart response that the same callback parses with a byte-level state
' machine, which carries over chunk boundaries. Each payload is stored in a sample and passed to
' firesample. A timer started in Attach sends a keep-alive request with the current UID every 90
' seconds.
Imports System.Net
Imports atscommon
Imports atstiming

Public Class cPanasonicAudioParser

	Inherits cAudioParser

	''' <summary>
	''' Cap on collected UID text; once it is exceeded, further page-1 data is ignored and no
	''' reconnect happens.
	''' </summary>
	Private Const MAXUIDLENGTH As Integer = 5120
	''' <summary>
	''' Most characters allowed in the Content-Type value (24) and in the Content-Length value (12)
	''' before the CR must appear.
	''' </summary>
	Private Const MAXTEXTLENGTH1 As Integer = 24
	Private Const MAXTEXTLENGTH2 As Integer = 12
	Private Const KEEPALIVEPAGE As String = "/cgi-bin/keep_alive?mode=audio&protocol=http&UID="
	Private Const KEEPALIVEINTERVAL As Integer = 90000

	Private basepage As String
	Private uidresponse As String
	Private uidvalue As String
	''' <summary>
	''' Fixed texts matched byte by byte at the start of each part: the boundary plus Content-Type,
	''' then the CRLF plus Content-Length that follows the type value.
	''' </summary>
	Private headerlines(1) As String
	Private headerbytes(1) As cBytes
	Private headerindex As Integer
	''' <summary>
	''' The readtype states are: 0 matches header bytes, 1 collects a value up to CR, 4 skips to a
	''' zero byte, 2 copies the payload, and 3 skips CR/LF before the next boundary. readoffset is
	''' the progress within the current state.
	''' </summary>
	Private readtype As Integer
	Private readoffset As Integer
	Private audiosample As cSample
	Private audiosubtype As AudioSubTypeEnum
	Private extractedtext As String
	Private extractedvalue As Integer
	Private keepalivetimer As Threading.Timer

	Private Class cBytes

		Public bytes() As Byte

	End Class

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As cTimer)

		MyBase.New(address, username, password, timeout, usessl, deviceid, timer, True)
		page1 = "/cgi-bin/getuid?FILE=2&vcodec=jpeg&Reply=info"
		page2 = "/cgi-bin/audio?connect=start&protocol=http&mode=in&UID="
		basepage = page2
		uidresponse = ""
		headerlines(0) = "--myboundary" + vbCrLf + "Content-Type: "
		headerbytes(0) = New cBytes
		headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
		headerlines(1) = vbCrLf + "Content-Length: "
		headerbytes(1) = New cBytes
		headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))

	End Sub

	''' <summary>
	''' The keep-alive starts only after the base attach and first fires 90 s later.
	''' </summary>
	Public Overrides Sub Attach()

		MyBase.Attach()
		keepalivetimer = New Threading.Timer(New Threading.TimerCallback(AddressOf keepalivetimercallback), Nothing, KEEPALIVEINTERVAL, KEEPALIVEINTERVAL)

	End Sub

	''' <summary>
	''' Stops the keep-alive before the base detaches.
	''' </summary>
	Public Overrides Sub Detach()

		If Not keepalivetimer Is Nothing Then
			keepalivetimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			keepalivetimer.Dispose()
		End If

		MyBase.Detach()

	End Sub

	Protected Overrides Sub onresponseheaders(ByVal response As System.Net.HttpWebResponse)

		' New headers for page 1 clear the UID text, so a new attempt does not reuse earlier data.
		Select Case pagestatus
			Case 0
				uidresponse = ""
				uidvalue = ""
		End Select

	End Sub

	Protected Overrides Sub audiodatacallback(ByVal data() As Byte, ByVal datasize As Integer)

		' Checking current page
		If pagestatus = 0 Then
			If uidresponse.Length > MAXUIDLENGTH Then Return
			uidresponse += System.Text.Encoding.ASCII.GetString(data, 0, datasize)
			' Looking for uid value
			If Not parseuidresponse(uidresponse) Then Return
			' The UID is appended to the stored base page, so repeated attempts never stack UIDs
			' in page2.
			page2 = basepage + uidvalue
			pagestatus = 1
			' Connecting to page 2 now
			internalreconnect(Nothing)
			Return
		End If

		' Initializing parameters
		If startflag Then
			startflag = False
			headerindex = 0
			readtype = 0
			readoffset = 0
			extractedtext = ""
		End If

		' Processing
		Dim index As Integer
		Dim readlength As Integer
		Dim text As String
		Dim numtextlength As Integer
		Dim currentchar As Byte

		Do
			Select Case readtype
				Case 0
					' Comparing header
					readlength = headerbytes(headerindex).bytes.Length - readoffset
					If datasize - index < readlength Then readlength = datasize - index
					For i As Integer = 0 To readlength - 1
						If data(index + i) <> headerbytes(headerindex).bytes(readoffset + i) Then
							parseerror = True
							Return
						End If
					Next
					index += readlength
					readoffset += readlength
					If readoffset = headerbytes(headerindex).bytes.Length Then
						readoffset = 0
						readtype = 1
					End If
				Case 1
					' Now looking for data
					readlength = datasize - index
					For i As Integer = 0 To readlength - 1
						' Read one character and point to next character
						text = Chr(data(index))
						readoffset += 1
						index += 1
						' Process the character
						numtextlength = IIf(headerindex = 0, MAXTEXTLENGTH1, MAXTEXTLENGTH2)
						' readoffset counts characters including the CR, so up to 24 type
						' characters (or 12 length characters) may precede it; a 25th character
						' that is not a CR is an error.
						If readoffset = numtextlength + 1 AndAlso text <> vbCr Then
							parseerror = True
							Return
						ElseIf text = vbCr Then
							If headerindex = 0 Then
								text = extractedtext.Trim()
								readoffset = 0
								readtype = 0
								headerindex = 1
								' Stepping back makes the CR count again as the first byte of
								' headerlines(1), which begins with CRLF.
								index -= 1
								extractedtext = ""
								Select Case text
									Case "audio/g.711-64k"
										audiosubtype = AudioSubTypeEnum.G711_64k_PCM
									Case "audio/g.726-32k"
										audiosubtype = AudioSubTypeEnum.G726_ADPCM
									Case Else
										parseerror = True
										Return
								End Select
							Else
								If Not cCommon.ParseValue(extractedtext.Trim(), extractedvalue) Then
									parseerror = True
									Return
								End If
								extractedtext = ""
								' The length includes the zero byte that state 4 consumes, so the
								' payload is one byte shorter: Content-Length 161 means 160 bytes
								' are copied.
								extractedvalue -= 1
								If extractedvalue < 1 Or extractedvalue > 20971520 Then
									parseerror = True
									Return
								End If
								' Creating sample and moving on to data collection
								createsample()
								readoffset = 0
								readtype = 4
							End If
							Exit For
						Else
							extractedtext += text
						End If
					Next
				Case 2
					readlength = extractedvalue - readoffset
					If datasize - index < readlength Then readlength = datasize - index
					' The payload goes into the sample buffer starting 28 bytes in, and readoffset
					' continues it across chunks.
					Buffer.BlockCopy(data, index, audiosample.samplebuffer, readoffset + 28, readlength)
					readoffset += readlength
					index += readlength
					If readoffset = extractedvalue Then
						firesample(deviceid, audiosample)
						readoffset = 0
						readtype = 3
					End If
				Case 3
					' Look for CRLF
					readlength = datasize - index
					For i As Integer = 0 To readlength - 1
						currentchar = data(index)
						' The first byte that is neither CR nor LF is left unread and matched as
						' the start of the next boundary.
						If currentchar <> 10 And currentchar <> 13 Then
							readoffset = 0
							readtype = 0
							headerindex = 0
							Exit For
						Else
							index += 1
						End If
					Next
				Case 4
					' Safety character precedes data in this audio server
					readlength = datasize - index
					For i As Integer = 0 To readlength - 1
						currentchar = data(index)
						index += 1
						If currentchar = 0 Then
							readoffset = 0
							readtype = 2
							Exit For
						End If
					Next
			End Select
			If index = datasize Then Exit Do
		Loop

	End Sub

	Private Function parseuidresponse(ByVal response As String) As Boolean

		Dim targetindex As Integer
		Dim endindex As Integer

		targetindex = response.IndexOf("UID=", StringComparison.InvariantCulture)
		If targetindex > -1 Then
			endindex = response.IndexOfAny(New Char() {ControlChars.Lf, ControlChars.Cr}, targetindex)
			If endindex > -1 Then
				uidvalue = response.Substring(targetindex + 4, endindex - targetindex - 4)
				Return True
			End If
		End If

		Return False

	End Function

	Private Sub keepalivetimercallback(ByVal state As Object)

		' Copied once, so the check and the request use the same value even if onresponseheaders
		' clears uidvalue in between.
		Dim uidvalue_ As String = uidvalue
		Select Case uidvalue_
			Case Is <> ""
				executeget(-2, KEEPALIVEPAGE + uidvalue_, "", False, Nothing, Nothing, "", "")
		End Select

	End Sub

End Class
