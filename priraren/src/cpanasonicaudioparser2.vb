' Reads audio from a camera over HTTP much like cPanasonicAudioParser, but the UID comes from
' outside through SetUID rather than from a device page. The part headers arrive in the order
' Content-length, then Content-type. SetUID rewrites page1 and arms a one-shot timer; two seconds
' later the timer reconnects if firstattachedflag is set, or rechecks every two seconds until it
' is. audiodatacallback parses each multipart part with a byte-level state machine spanning chunk
' boundaries and passes each payload to firesample. uidtimerhandle serialises timer use with
' Detach.
Imports System.Threading
Imports atscommon
Imports atstiming

Public Class cPanasonicAudioParser2

	Inherits cAudioParser

	Private Const MAXUIDLENGTH As Integer = 5120
	''' <summary>
	''' Most characters allowed in the type value (24, headerindex 1) and the length value (12,
	''' headerindex 0) before the CR.
	''' </summary>
	Private Const MAXTEXTLENGTH1 As Integer = 24
	Private Const MAXTEXTLENGTH2 As Integer = 12

	Private basepage As String
	Private uidvalue As String
	Private headerlines(1) As String
	Private headerbytes(1) As cBytes
	Private headerindex As Integer
	''' <summary>
	''' The readtype states are: 0 matches header text, 1 collects a value up to CR, 4 skips the
	''' line ends after the type, 2 copies the payload, and 3 skips CR/LF before the next boundary.
	''' </summary>
	Private readtype As Integer
	Private readoffset As Integer
	Private audiosample As cSample
	Private audiosubtype As AudioSubTypeEnum
	Private extractedtext As String
	Private extractedvalue As Integer
	Private uidtimer As Threading.Timer
	Private uidtimerhandle As New AutoResetEvent(True)

	Private Class cBytes

		Public bytes() As Byte

	End Class

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As cTimer)

		MyBase.New(address, username, password, timeout, usessl, deviceid, timer, True)
		page1 = "/cgi-bin/audio?connect=start&protocol=http&mode=in&UID="
		basepage = page1
		headerlines(0) = "--myboundary" + vbCrLf + "Content-length: "
		headerbytes(0) = New cBytes
		headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
		headerlines(1) = vbCrLf + "Content-type: "
		headerbytes(1) = New cBytes
		headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
		' Created stopped; only SetUID and uidtimerwork arm it.
		uidtimer = New Threading.Timer(New TimerCallback(AddressOf uidtimerwork), Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

	End Sub

	''' <summary>
	''' The base detaches first, then the timer is stopped and set to Nothing under uidtimerhandle.
	''' SetUID and uidtimerwork check for Nothing under the same lock, so neither rearms a disposed
	''' timer.
	''' </summary>
	Public Overrides Sub Detach()

		MyBase.Detach()
		uidtimerhandle.WaitOne()
		uidtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
		uidtimer.Dispose()
		uidtimer = Nothing
		uidtimerhandle.Set()

	End Sub

	''' <summary>
	''' The UID is appended to basepage each time, so a second call replaces the first UID rather
	''' than stacking it. Each call restarts the 2000 ms delay, so calls in quick succession lead to
	''' a single reconnect.
	''' </summary>
	Public Sub SetUID(ByVal uid As String)

		page1 = basepage + uid
		uidtimerhandle.WaitOne()
		If uidtimer Is Nothing Then
			uidtimerhandle.Set()
			Return
		End If
		uidtimer.Change(2000, Threading.Timeout.Infinite)
		uidtimerhandle.Set()

	End Sub

	Protected Overrides Sub audiodatacallback(ByVal data() As Byte, ByVal datasize As Integer)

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
						numtextlength = IIf(headerindex = 1, MAXTEXTLENGTH1, MAXTEXTLENGTH2)
						If readoffset = numtextlength + 1 AndAlso text <> vbCr Then
							parseerror = True
							Return
						ElseIf text = vbCr Then
							If headerindex = 1 Then
								text = extractedtext.Trim()
								readoffset = 0
								readtype = 4
								extractedtext = ""
								Select Case text
									Case "audio/g726"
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
								' Unlike the other parser, no byte is subtracted: the length is
								' the exact payload size and must lie between 1 and 20971520.
								If extractedvalue < 1 Or extractedvalue > 20971520 Then
									parseerror = True
									Return
								End If
								' Creating sample and moving on to data collection
								createsample()
								readoffset = 0
								readtype = 0
								headerindex = 1
								' Stepping back lets the CR be matched as the first byte of
								' headerlines(1), which begins with CRLF.
								index -= 1
							End If
							Exit For
						Else
							extractedtext += text
						End If
					Next
				Case 2
					readlength = extractedvalue - readoffset
					If datasize - index < readlength Then readlength = datasize - index
					' The payload is written 28 bytes into the sample buffer, and readoffset
					' continues it over chunks.
					Buffer.BlockCopy(data, index, audiosample.samplebuffer, readoffset + 28, readlength)
					readoffset += readlength
					index += readlength
					If readoffset = extractedvalue Then
						firesample(deviceid, audiosample)
						readoffset = 0
						readtype = 3
					End If
				' State 4 skips the CR/LF up to the second LF after the type line, and the
				' payload starts at the next byte. State 3 skips CR/LF before the next boundary.
				Case 3, 4
					' Look for CRLF
					readlength = datasize - index
					For i As Integer = 0 To readlength - 1
						currentchar = data(index)
						If currentchar <> 10 And currentchar <> 13 Then
							If readtype = 4 Then
								readoffset = 0
								readtype = 2
							Else
								readoffset = 0
								readtype = 0
								headerindex = 0
							End If
							Exit For
						Else
							index += 1
							' Here readoffset counts LFs. Example: after 'audio/g726' CR LF CR LF,
							' state 1 has already consumed the first CR, so state 4 sees LF, CR,
							' LF and switches after the second LF.
							If readtype = 4 AndAlso currentchar = 10 Then
								readoffset += 1
								If readoffset = 2 Then
									readoffset = 0
									readtype = 2
									Exit For
								End If
							End If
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

	''' <summary>
	''' Reconnects to the page set by SetUID once firstattachedflag is set; until then it rearms
	''' itself every 2 seconds, unless Detach has set the timer to Nothing.
	''' </summary>
	Private Sub uidtimerwork(ByVal state As Object)

		' Checking if we are to reconnect
		If firstattachedflag Then
			internalreconnect(Nothing)
		Else
			uidtimerhandle.WaitOne()
			If Not uidtimer Is Nothing Then uidtimer.Change(2000, Threading.Timeout.Infinite)
			uidtimerhandle.Set()
		End If

	End Sub

End Class
