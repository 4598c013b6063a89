' Base for event parsers over an HTTP connection. Received bytes are decoded as ASCII and appended
' to notificationscache, and a subclass parses them in parsenotificationsdata. Results go out
' through the NotifyNative and NotifyOnvif events.
Imports atscommon
Imports atscommon.cCommon
Imports atscomm.cConvert


Public MustInherit Class cEventParser
    Inherits cHTTPParser

    Public Event NotifyNative(ByVal deviceid As Short, ByVal devicesourceid As DeviceSource, ByVal status As Integer)
    Public Event NotifyOnvif(ByVal deviceid As Short, ByVal source As cDynamicEventSource)

    ''' <summary>
    ''' 10240 * 20 = 204800 characters.
    ''' </summary>
    Private Const MAXLIMIT As Integer = 10240 * 20      ' 200 Kb

    ''' <summary>
    ''' Passed to the base constructor as its cache size.
    ''' </summary>
    Private Const HTTPCACHESIZE As Integer = 10240

#Region "Properties"
    Protected deviceid As Short
    Protected deviceport As Integer
    ''' <summary>
    ''' This class only appends to this cache and clears it; any removal of parsed text is left to
    ''' parsenotificationsdata.
    ''' </summary>
    Protected notificationscache As String
#End Region

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, _
            ByVal deviceid As Short, ByVal deviceport As Integer)

        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)

        Me.deviceid = deviceid
        Me.deviceport = deviceport

    End Sub

    ''' <summary>
    ''' Returns an empty list by default; subclasses that know dynamic sources override it.
    ''' </summary>
    Public Overridable Function GetDynamicSources() As List(Of cDynamicEventSource)
        Return New List(Of cDynamicEventSource)
    End Function

    ''' <summary>
    ''' Visual Basic lets only the declaring class use RaiseEvent, so subclasses raise both events
    ''' through these helpers.
    ''' </summary>
    Protected Sub firenotifynative(ByVal deviceid As Short, ByVal devicesourceid As DeviceSource, ByVal status As Integer)
        RaiseEvent NotifyNative(deviceid, devicesourceid, status)
    End Sub

    Protected Sub firenotifyonvif(ByVal deviceid As Short, ByVal source As cDynamicEventSource)
        RaiseEvent NotifyOnvif(deviceid, source)
    End Sub

#Region "Callback handlers"

    ''' <summary>
    ''' Runs for every received chunk, so parsenotificationsdata sees the whole accumulated cache on
    ''' each call.
    ''' </summary>
    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        Dim partstr As String

        partstr = Text.Encoding.ASCII.GetString(data, 0, datasize)

        If startflag Then
            startflag = False
            Me.notificationscache = ""
        End If

        ' Checked before appending, so the cache can exceed MAXLIMIT by up to one chunk before it
        ' is reset.
        If Me.notificationscache.Length > MAXLIMIT Then
            Me.notificationscache = ""
        End If

        Me.notificationscache = Me.notificationscache + partstr

        parsenotificationsdata()
    End Sub

    Protected MustOverride Sub parsenotificationsdata()

    ''' <summary>
    ''' Command responses are ignored; this parser only acts on attached stream data.
    ''' </summary>
    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        Return
    End Sub

#End Region

End Class
