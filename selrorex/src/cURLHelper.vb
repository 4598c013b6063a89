''' <summary>
''' Builds RTSP request paths by appending device-specific path segments and query strings to a base
''' address. Every function is pure string composition with no I/O. Numeric selectors, mostly
''' mediatypeid and customstream, pick between fixed path shapes, and optional query parameters are
''' added only when their argument is positive.
''' </summary>
Public Class cURLHelper
	Public Shared Function ComposeAxis(ByVal rtspbase As String, ByVal deviceport As Integer, ByVal virtualport As Integer, ByVal mediatypeid As Integer, ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal bitrate As Integer, ByVal maxbitrate As Integer, ByVal bitratepriority As Integer, ByVal rotation As Integer, ByVal attachaudio As Integer) As String
		Dim rtsppath As String
		' Only index 1 of this array is used.
		Dim rtspcamera(2) As Integer
		rtsppath = rtspbase
		rtspcamera(1) = deviceport
		' virtualport replaces the port only when deviceport is exactly 1; any other deviceport is
		' used as given.
		If rtspcamera(1) = 1 Then
			If virtualport > 0 Then
				rtspcamera(1) = virtualport
			End If
		End If
		Select Case mediatypeid
			Case 2
				rtsppath &= "/mpeg4/" & atscomm.cConvert.ToString(rtspcamera(1)) & "/media.amp"
			Case 3
				rtsppath &= "/axis-media/media.amp?videocodec=h264&camera=" & atscomm.cConvert.ToString(rtspcamera(1))
				' The resolution is appended only when both width and height are positive, as in
				' "&resolution=640x480".
				If resolutionwidth > 0 And resolutionheight > 0 Then
					rtsppath &= "&resolution=" & atscomm.cConvert.ToString(resolutionwidth) & "x" & atscomm.cConvert.ToString(resolutionheight)
				End If
				If framerate > 0 Then
					rtsppath &= "&fps=" & atscomm.cConvert.ToString(framerate)
				End If
				If compression > 0 Then
					rtsppath &= "&compression=" & atscomm.cConvert.ToString(compression)
				End If
				If bitrate > 0 Then
					' A value of 0 means leave the parameter out, so 1 stands for a literal 0;
					' every value above 1 is sent as it is. The rotation branch below follows the
					' same rule.
					If bitrate = 1 Then
						rtsppath &= "&videobitrate=0"
					Else
						rtsppath &= "&videobitrate=" & atscomm.cConvert.ToString(bitrate)
					End If
				End If
				If maxbitrate > 0 Then
					rtsppath &= "&videomaxbitrate=" & atscomm.cConvert.ToString(maxbitrate)
				End If
				If bitratepriority > 0 Then
					' Choose is 1-based, so 1 maps to none, 2 to framerate and 3 to quality.
					' Values above 3 give Nothing, which concatenates as empty and leaves the key
					' with no value.
					rtsppath = rtsppath & "&videobitratepriority=" & Choose(bitratepriority, "none", "framerate", "quality")
				End If
				If rotation > 0 Then
					If rotation = 1 Then
						rtsppath &= "&rotation=0"
					Else
						rtsppath &= "&rotation=" & atscomm.cConvert.ToString(rotation)
					End If
				End If
				' Audio is switched off only when attachaudio is 0; any other value adds nothing.
				If attachaudio = 0 Then
					rtsppath &= "&audio=0"
				End If
		End Select
		Return rtsppath
	End Function
	''' <summary>
	''' recordingid is inserted exactly as given, with no escaping, and pull is written as whatever
	''' text cConvert.ToString produces for the Boolean.
	''' </summary>
	Public Shared Function ComposeAxis(ByVal rtspbase As String, ByVal recordingid As String, ByVal pull As Boolean) As String
		Dim rtsppath As String
		rtsppath = rtspbase & "/axis-media/media.amp?recordingid=" & recordingid & "&pull=" & atscomm.cConvert.ToString(pull)
		Return rtsppath
	End Function
	Public Shared Function ComposeioImage(ByVal rtspbase As String, ByVal deviceport As Integer, ByVal customstream As Integer) As String
		Dim rtsppath As String
		rtsppath = rtspbase
		' customstream 1 adds no extra segment, and any other value inserts "/S". With deviceport
		' 2, customstream 1 gives base & "/ioImage/2" and customstream 2 gives base &
		' "/ioImage/S/2".
		rtsppath = rtsppath & "/ioImage" & IIf(customstream = 1, "", "/S") & "/" & atscomm.cConvert.ToString(deviceport)
		Return rtsppath
	End Function
	Public Shared Function ComposeIQeye(ByVal rtspbase As String, ByVal attachaudio As Integer, ByVal usehttp As Boolean) As String
		Dim rtsppath As String
		rtsppath = rtspbase
		' usehttp selects the path prefix, and attachaudio 0 then adds the query "?mm=v".
		If usehttp = False Then
			rtsppath &= "/now.mp4"
		Else
			rtsppath &= "/rtsp/now.mp4"
		End If
		If attachaudio = 0 Then rtsppath &= "?mm=v"
		Return rtsppath
	End Function
	Public Shared Function ComposeSanyo(ByVal rtspbase As String, ByVal deviceport As Integer, ByVal mediatypeid As Integer, ByVal customstream As Integer) As String
		Dim rtsppath As String
		rtsppath = rtspbase
		' mediatypeid 3 always takes h264 stream 1. Every other value takes the jpeg path, with
		' customstream as the stream number.
		If mediatypeid = 3 Then
			rtsppath = rtsppath & "/VideoInput/" & atscomm.cConvert.ToString(deviceport) & "/h264/1"
		Else
			rtsppath = rtsppath & "/VideoInput/" & atscomm.cConvert.ToString(deviceport) & "/jpeg/" & atscomm.cConvert.ToString(customstream)
		End If
		Return rtsppath
	End Function
	Public Shared Function ComposeSanyo2(ByVal rtspbase As String, ByVal deviceport As Integer, ByVal mediatypeid As Integer, ByVal customstream As Integer) As String
		Dim rtsppath As String
		' Only mediatypeid 99 produces a path; every other value returns an empty string.
		If mediatypeid <> 99 Then Return String.Empty
		rtsppath = rtspbase
		rtsppath = rtsppath & "/VideoInput/" & atscomm.cConvert.ToString(deviceport) & "/h264/" & atscomm.cConvert.ToString(customstream)
		Return rtsppath
	End Function
	Public Shared Function ComposePanasonic(ByVal rtspbase As String, ByVal virtualport As Integer, ByVal mediatypeid As Integer, ByVal customstream As Integer, ByVal usehttp As Boolean) As String
		Dim rtsppath As String
		Dim src As String
		src = ""
		' Over HTTP the segment "/Src" goes between the base and the media segment.
		If usehttp Then
			src = "/Src"
		End If
		rtsppath = rtspbase
		Select Case mediatypeid
			Case 2
				rtsppath = rtsppath & src & "/MediaInput/mpeg4"
			Case 3
				rtsppath = rtsppath & src & "/MediaInput/h264"
			' For other media types customstream 1 gives the main h264 stream, and any other value
			' gives stream_2.
			Case Else
				If customstream = 1 Then
					rtsppath = rtsppath & src & "/MediaInput/h264"
				Else
					rtsppath = rtsppath & src & "/MediaInput/h264/stream_2"
				End If
		End Select
		' A positive virtualport appends a channel segment; for example 2 gives ".../ch_2".
		If virtualport > 0 Then
			rtsppath = rtsppath & "/ch_" & atscomm.cConvert.ToString(virtualport)
		End If
		Return rtsppath
	End Function
	Public Shared Function ComposePanasonic2(ByVal rtspbase As String, ByVal virtualport As Integer, ByVal mediatypeid As Integer, ByVal customstream As Integer, ByVal usehttp As Boolean) As String
		Dim rtsppath As String
		Dim src As String
		' Returns an empty string unless mediatypeid is 99. customstream then picks the main
		' stream or stream_2 in the same way as above.
		If mediatypeid <> 99 Then Return ""
		src = ""
		If usehttp Then
			src = "/Src"
		End If
		rtsppath = rtspbase
		If customstream = 1 Then
			rtsppath = rtsppath & src & "/MediaInput/mpeg4"
		Else
			rtsppath = rtsppath & src & "/MediaInput/mpeg4/stream_2"
		End If
		If virtualport > 0 Then
			rtsppath = rtsppath & "/ch_" & atscomm.cConvert.ToString(virtualport)
		End If
		Return rtsppath
	End Function
End Class
