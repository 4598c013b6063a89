Imports atscommon

Partial Public Class cNORTEVIOAudioParser
Inherits cAudioParser

''' <summary>
''' Each audio sample carries exactly this many payload bytes after its 28-byte header.
''' </summary>
Private Const AUDIOCHUNKSIZE As Integer = 512

Private audiosample As cSample
Private audiosubtype As AudioSubTypeEnum
''' <summary>
''' Bytes already copied into the current audiosample. It is kept across callbacks so that one chunk
''' may span several buffers.
''' </summary>
Private readoffset As Integer
Private serverreceiver As atsnet.cTCPServerReceiver

Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As atstiming.cTimer)
	MyBase.New(address, username, password, timeout, usessl, deviceid, timer, False)
	audiosubtype = AudioSubTypeEnum.Undefined
End Sub

Public Sub SetReceiver(ByVal receiver As atsnet.cTCPServerReceiver)
	serverreceiver = receiver
End Sub

Public Overrides Sub Attach()
	startflag = True
	If Not serverreceiver Is Nothing Then AddHandler serverreceiver.SampleData, AddressOf receiversampledatahandler
End Sub

Public Overrides Sub Detach()
	If Not serverreceiver Is Nothing Then
		RemoveHandler serverreceiver.SampleData, AddressOf receiversampledatahandler
		serverreceiver.Close()
	End If
End Sub

Protected Overrides Sub audiodatacallback(ByVal data() As Byte, ByVal datasize As Integer)
	Dim readsize As integer,readedsofar As Integer
	Do
		readsize = AUDIOCHUNKSIZE - readoffset
		If datasize - readedsofar < readsize Then readsize =datasize - readedsofar

		' A new sample is begun only at a chunk boundary, so bytes keep filling the same sample
		' until 512 are reached.
		If readoffset = 0 Then createsample(AUDIOCHUNKSIZE)
		Buffer.BlockCopy(data, readedsofar, audiosample.samplebuffer, 28 + readoffset, readsize)
		readedsofar += readsize
		readoffset += readsize

		' Example: 700 bytes arriving with readoffset 0 fire one full sample. The remaining 188
		' bytes start a new sample, leaving readoffset at 188 for the next call.
		If readoffset = AUDIOCHUNKSIZE Then
			firesample(deviceid, audiosample)
			readoffset =0
		End If
	Loop While Not readedsofar = datasize
End Sub

''' <summary>
''' Receiver data takes the same chunking path as attached HTTP data; the context is not used.
''' </summary>
Private Sub receiversampledatahandler(ByVal context As Integer, ByVal data() As Byte, ByVal datasize As Integer)
	audiodatacallback(data, datasize)
End Sub

End Class
