' Manages up to five motion core parsers for one device, chosen by brand and version, and keeps
' their metadata settings in step. Settings given through ProvideMetaData and MetaDataContext are
' stored here and also pushed to any cores already present, so they take effect whether set before
' or after AttachAll. AttachAll builds each core, gives it these settings and an ID, and then
' attaches it. DetachAll detaches the cores and clears every slot.
Imports atscommon
Imports System.Threading

Public Class cMotionParser
    Public Const AXISDEFAULTLEFT As Integer = 500
    Public Const AXISDEFAULTTOP As Integer = 500
    Public Const AXISDEFAULTRIGHT As Integer = 9499
    Public Const AXISDEFAULTBOTTOM As Integer = 9499
    Public Const AXISDEFAULTSENSITIVITY As Integer = 90
    Public Const AXISDEFAULTHISTORY As Integer = 90
    Public Const AXISDEFAULTOBJECTSIZE As Integer = 15

    ''' <summary>
    ''' Number of core slots; a brand 1 core uses the slot for its windowid minus one, and brand 2
    ''' uses slot 0.
    ''' </summary>
    Private Const MAXCOREPARSERS As Integer = 5

    ''' <summary>
    ''' Context stored whenever a negative context is set.
    ''' </summary>
    Private Const DEFAULTCONTEXT As Short = -2

    Private metadatacontextproperty As Short
    ''' <summary>
    ''' Indexed by slot; empty slots are Nothing and are skipped by every loop.
    ''' </summary>
    Private motioncoreparsers(MAXCOREPARSERS - 1) As cMotionParserCore
    Private address As String
    Private username As String
    Private password As String
    Private timeout As Integer
    Private usessl As Integer
    Private deviceid As Short
    Private deviceport As Integer
    Private metadatacode As String
    ''' <summary>
    ''' Kept so that cores created later in AttachAll receive the same callback as the existing
    ''' ones.
    ''' </summary>
    Private metadatacallback As MetaDataCallback

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
        Me.address = address
        Me.username = username
        Me.password = password
        Me.timeout = timeout
        Me.usessl = usessl
        Me.deviceid = deviceid
        Me.deviceport = deviceport

        metadatacontextproperty = DEFAULTCONTEXT
    End Sub

    Public Property MetaDataContext() As Short
        Get
            Return metadatacontextproperty
        End Get
        Set(ByVal value As Short)
            Dim tempint As Integer

            ' Any negative value, for example -5, is stored as -2.
            If value < 0 Then
                metadatacontextproperty = DEFAULTCONTEXT
            Else
                metadatacontextproperty = value
            End If

            For tempint = 0 To MAXCOREPARSERS - 1
                If motioncoreparsers(tempint) IsNot Nothing Then
                    motioncoreparsers(tempint).MetaDataContext = metadatacontextproperty
                    ' Each Axis core's ID becomes its slot plus one, which equals its windowid.
                    ' Other cores keep the ID given in AttachAll.
                    If TypeOf motioncoreparsers(tempint) Is cAxisMotionParserCore Then
                        motioncoreparsers(tempint).MetaDataID = tempint + 1
                    End If
                End If
            Next
        End Set
    End Property

    Public Sub ProvideMetaData(ByVal datacode As String, ByVal datacallback As MetaDataCallback)
        Dim tempint As Integer

        metadatacode = datacode
        metadatacallback = datacallback

        For tempint = 0 To MAXCOREPARSERS - 1
            If motioncoreparsers(tempint) IsNot Nothing Then
                motioncoreparsers(tempint).ProvideMetaData(datacode, datacallback)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Brand 1 builds one cAxisMotionParserCore per row. Brand 2 builds a single core in slot 0:
    ''' cIQeyeMotionParserCore4 for version 0 and cIQeyeMotionParserCore for version 1. Any other
    ''' brand or version, and an empty row array, attaches nothing.
    ''' </summary>
    Public Sub AttachAll(ByVal brandid As Integer, _
            ByVal version As Integer, _
            ByVal motionwindowrows() As cServerDataSet.MOTIONWINDOWSRow)
        Dim windowid As Integer
        Dim tempaxis As cAxisMotionParserCore
        Dim tempiqeye As cIQeyeMotionParserCore
        Dim tempiqeye4 As cIQeyeMotionParserCore4
        Dim tempint As Integer

        Select Case brandid
            Case 1
                For tempint = 0 To UBound(motionwindowrows)
                    windowid = motionwindowrows(tempint).windowid
                    ' Rows with a windowid outside 1 to 5 are skipped because the windowid picks
                    ' the slot; windowid 3, for example, goes to slot 2 with MetaDataID 3.
                    If windowid < 1 OrElse windowid > MAXCOREPARSERS Then Continue For

                    tempaxis = New cAxisMotionParserCore(address, username, password, timeout, usessl, deviceid, deviceport)
                    ' Metadata settings are copied from this object, so values set earlier through
                    ' ProvideMetaData and MetaDataContext apply to the new core.
                    tempaxis.ProvideMetaData(metadatacode, metadatacallback)
                    tempaxis.MetaDataContext = metadatacontextproperty
                    tempaxis.MetaDataID = windowid
                    tempaxis.SetMotionParameters(motionwindowrows(tempint).left, _
                        motionwindowrows(tempint).top, _
                        motionwindowrows(tempint).right, _
                        motionwindowrows(tempint).bottom, _
                        motionwindowrows(tempint).sensitivity, _
                        motionwindowrows(tempint).history, _
                        motionwindowrows(tempint).objectsize)
                    motioncoreparsers(windowid - 1) = tempaxis
                    motioncoreparsers(windowid - 1).Attach()
                Next

            Case 2
                If version = 0 Then
                    tempiqeye4 = New cIQeyeMotionParserCore4(address, username, password, timeout, usessl, deviceid, deviceport)
                    tempiqeye4.ProvideMetaData(metadatacode, metadatacallback)
                    tempiqeye4.MetaDataContext = metadatacontextproperty
                    ' Brand 2 cores report with MetaDataID 0, and the MetaDataContext setter does
                    ' not renumber them because they are not cAxisMotionParserCore.
                    tempiqeye4.MetaDataID = 0
                    tempiqeye4.SetMotionParameters()
                    motioncoreparsers(0) = tempiqeye4
                    motioncoreparsers(0).Attach()
                End If

                If version = 1 Then
                    tempiqeye = New cIQeyeMotionParserCore(address, username, password, timeout, usessl, deviceid, deviceport)
                    tempiqeye.ProvideMetaData(metadatacode, metadatacallback)
                    tempiqeye.MetaDataContext = metadatacontextproperty
                    tempiqeye.MetaDataID = 0
                    tempiqeye.SetMotionParameters()
                    motioncoreparsers(0) = tempiqeye
                    motioncoreparsers(0).Attach()
                End If

        End Select
    End Sub

    Public Sub DetachAll()
        Dim tempint As Integer

        For tempint = 0 To MAXCOREPARSERS - 1
            If motioncoreparsers(tempint) IsNot Nothing Then
                motioncoreparsers(tempint).Detach()
            End If
            ' Each slot is cleared even when already empty, so a later AttachAll starts with no
            ' cores.
            motioncoreparsers(tempint) = Nothing
        Next
    End Sub
End Class
