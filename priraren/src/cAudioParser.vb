Imports atscommon

Public MustInherit Class cAudioParser
Inherits cHTTPParser

Public Event Sample(ByVal deviceid As Short, ByVal asample As cSample)

''' <summary>
''' Read cache size handed to cHTTPParser for audio streams.
''' </summary>
Private Const HTTPCACHESIZE As Integer = 1024

Protected deviceid As Short
Protected timer As atstiming.cTimer

Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As atstiming.cTimer, ByVal forcereconnect As Boolean)
	MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, forcereconnect)
	Me.deviceid = deviceid
	Me.timer = timer
End Sub

''' <summary>
''' Data from the attached stream goes straight to the subclass's audiodatacallback.
''' </summary>
Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
	audiodatacallback(data, datasize)
End Sub

''' <summary>
''' Responses to executed commands produce no samples in audio parsers.
''' </summary>
Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
End Sub

Protected MustOverride Sub audiodatacallback(ByVal data() As Byte, ByVal datasize As Integer)

''' <summary>
''' Subclasses call this once a sample is complete. It raises Sample with the given device id.
''' </summary>
Protected Sub firesample(ByVal deviceid As Short, ByVal sample As cSample)
	RaiseEvent Sample(deviceid, sample)
End Sub
End Class
