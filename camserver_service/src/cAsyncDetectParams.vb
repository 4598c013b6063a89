''' <summary>
''' The input and the result of one device detection (cHTTPDetector.StartDetectDevice). basicresult
''' is 0 when the device was recognised, -1 when it could not be reached and -2 when it was reached
''' but not recognised. A native device is given by outnativetypeid, an ONVIF one (basicisonvif) by
''' the outdynamic* fields, which the following "device add" stores.
''' </summary>
Public Class cAsyncDetectParams
    Public ReadOnly dynamicid As Long

    Public clientcontext As Short
    Public address As String
    Public username As String
    Public password As String
    Public timeout As Integer
    Public prioritizeonvif As Boolean
    Public createuser As Boolean

    Public basicresult As Integer
    Public basicisonvif As Boolean
    Public outnativetypeid As Integer
    Public outdynamicid As Long
    Public outdynamictype As atscommon.cDeviceType
    Public outdynamicprofiles As cDynamicProfile()
    Public outdynamicversions As String = ""
    Public outdynamicdeviceaddress As String = ""
    Public outdynamicmediaaddress As String = ""
    Public outdynamicptzaddress As String = ""
    Public outdynamiceventaddress As String = ""
    Public outdynamicanalyticsaddress As String = ""
    Public outdynamicimagingservice As String = ""

    Public Sub New(ByVal id As Long)
        dynamicid = id
    End Sub
End Class
