' Base class for motion parsers: a cHTTPParser with a 10240-byte cache that hands every chunk of
' received stream data to motiondatacallback, which each subclass implements as its own stream
' parser. SetMotionParameters does nothing by default, and cIQeyeMotionParserCore4 overrides it to
' set its request page.
Imports atscommon

Public MustInherit Class cMotionParserCore
    Inherits cHTTPParser

    Private Const HTTPCACHESIZE As Integer = 10240
    Protected deviceid As Short
    Protected deviceport As Integer

    ' ****************************************************************************
    ' Public methods
    ' ****************************************************************************
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
        ' The final False sits in the position where cMJPEGParser passes its forcereconnect flag.
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)
        Me.deviceid = deviceid
        Me.deviceport = deviceport
    End Sub

    Public Overridable Sub SetMotionParameters()

    End Sub

    ' ****************************************************************************
    ' Private methods
    ' ****************************************************************************
    Protected Overrides Sub attachdatacallback( _
        ByVal data() As Byte, _
        ByVal datasize As Integer)

        ' Every received chunk goes to the subclass parser unchanged.
        motiondatacallback(data, datasize)
    End Sub

    ''' <summary>
    ''' Command responses are not handled by motion parsers.
    ''' </summary>
    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    ' ****************************************************************************
    ' Protected methods
    ' ****************************************************************************
    Protected MustOverride Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)

End Class
