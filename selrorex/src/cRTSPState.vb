' Holds the mutable state of one RTSP client connection, grouped by purpose: server address and
' sockets, HTTP request and response objects, the current command with its sequence counter,
' receive and parse progress, interleaved binary data, authentication values, description data,
' per-subsession video and audio parameters, session values, wait handles and the RTP and RTCP
' helpers. Apart from sizing the receive buffer in the constructor the class has no logic. Other
' code reads and writes its public fields directly, so keeping them consistent is up to those
' callers.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class cRTSPState
	Public rtspaddress As String
	Public rtsppath As String
	Public rtspendpoint As IPEndPoint
	''' <summary>
	''' A VB array bound is the upper index, so this declares two sockets, at indices 0 and 1.
	''' </summary>
	Public rtspsockets(1) As Socket
	Public rtspsocketindex As Integer
	Public httpendpoint As IPEndPoint
	Public httpguid As String
	Public httpgetrequest As HttpWebRequest
	Public httpgetresponse As HttpWebResponse
	Public httpgetresponsestream As Stream
	Public httppostrequest As HttpWebRequest
	Public httppostrequeststream As Stream
	Public maincommand As String
	Public mainrtspcommand As String
	Public cseq As Integer
	Public receivebuffer() As Byte
	Public receivebuffersize As Integer
	Public receivetype As Integer
	''' <summary>
	''' The bound 255 gives 256 bytes.
	''' </summary>
	Public uselessbuffer(255) As Byte
	Public mainresponsestring As String
	Public rtspdatastring As String
	Public rtspdatasize As Integer
	Public rtspdataread As Integer
	Public httpdatasize As Integer
	Public httpdataread As Integer
	Public parseerror As Boolean
	Public awaitingdata As Boolean
	Public videortpchannel As Byte
	Public videortcpchannel As Byte
	Public audiortpchannel As Byte
	Public audiortcpchannel As Byte
	''' <summary>
	''' Three bytes, indices 0 to 2.
	''' </summary>
	Public binaryheader(2) As Byte
	Public binarydata() As Byte
	Public binarydataoffset As Integer
	Public binarydatasize As Integer
	Public binarychannel As Integer
	Public videortcpsenderror As Boolean
	Public audiortcpsenderror As Boolean
	Public sendbuffer() As Byte
	Public sendbufferlength As Integer
	Public sendbufferoffset As Integer
	Public reconnected As Boolean
	'authentication data
	Public authset As Boolean
	Public basicauth As Boolean
	Public digestauth As Boolean
	Public digestrtspuri As String
	Public digesthttpuri As String
	Public digestnonce As String
	Public digestrealm As String
	Public digestopaque As String
	'describe data
	Public contenttype As String
	Public contentbase As String
	Public contentrtsplength As Integer
	Public contenthttplength As Integer
	'video subsession and ids
	Public videosubsessionexists As Boolean
	Public videopayload As Integer
	Public videortpmap As String
	Public videofmtp As String
	Public videocontrol As String
	Public videosubsessionsetup As Boolean
	Public videotransportssrc As String
	''' <summary>
	''' Two ports, at indices 0 and 1; audioserverports has the same shape.
	''' </summary>
	Public videoserverports(1) As Integer
	Public videoh264configuration() As Byte
	Public videoh264configurationsize As Integer
	Public videoh264width As Integer
	Public videoh264height As Integer
	Public videoh264packetization As Integer
	Public videompeg4visualrate As Integer
	Public videompeg4visualconfiguration() As Byte
	Public videompeg4visualconfigurationsize As Integer
	Public videompeg4visualwidth As Integer
	Public videompeg4visualheight As Integer
	'audio subsession and ids
	Public audiosubsessionexists As Boolean
	Public audiopayload As Integer
	Public audiortpmap As String
	Public audiofmtp As String
	Public audiocontrol As String
	Public audiosubsessionsetup As Boolean
	Public audiotransportssrc As String
	Public audioserverports(1) As Integer
	Public audiompeg4genericrate As Integer
	Public audiompeg4genericmode As String
	Public audiompeg4genericconfig As String
	Public audiompeg4genericsizelength As Integer
	Public audiompeg4genericindexlength As Integer
	Public audiompeg4genericbitrate As Integer
	'RTSP session
	Public rtspsession As String
	Public setupmedia As String
	Public sdpdescription As String
	Public rtpinfo As String
	Public teardown As Integer
	Public teardownused As Boolean
	'asynchronous events
	Public teardownhandle As New ManualResetEvent(False)
	''' <summary>
	''' These AutoResetEvents start signaled, so the first wait on each passes at once; each
	''' successful wait resets the event, which admits one holder at a time until Set is called
	''' again.
	''' </summary>
	Public sendhandle As New AutoResetEvent(True)
	Public connectionhandle As New AutoResetEvent(True)
	Public keepalivehandle As New AutoResetEvent(True)
	Public udphandle As New AutoResetEvent(True)
	'rtp receivers
	Public videortpreceiver As cRTPReceiver
	Public audiortpreceiver As cRTPReceiver
	'rtcp senders
	Public videortcp As cRTCP
	Public audiortcp As cRTCP
	'open station parameters
	Public setparameterflag As Boolean
	Public getparameterflag As Boolean
	'initialization
	Public Sub New(ByVal buffersize As Integer)
		ReDim receivebuffer(buffersize - 1)
		receivebuffersize = buffersize
	End Sub
End Class
