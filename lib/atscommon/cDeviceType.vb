''' <summary>
''' Analytic functions of a device type, as the bit mask held in DEVICETYPES.analytics.
''' </summary>
<Flags()>
Public Enum AnalyticFlags
    None = 0
    crowded = 1
    exclusion = 2
    camera = 4
    faceprotect = 8
    areadetection = 16
End Enum

''' <summary>
''' A device type, filled from a static DEVICETYPES row (administration server) or from a dynamic
''' DYNAMICTYPES row (detected ONVIF device).
''' </summary>
Public Class cDeviceType

    Public Enum Brands
        ONVIF = 0
        axis = 1
        IQeye = 2
        ioImage = 3
        Sanyo = 4
        Panasonic = 5
    End Enum

    Public Enum Detections
        mowing = 1
    End Enum

    ' How a dynamic (ONVIF) type authenticates its SOAP requests; static types use NONE.
    Public Enum AuthTypes
        NONE = 0
    End Enum

    Public typename As String
    Public friendname As String
    Public autptz As Integer
    Public ports As Integer
    Public brandid As Integer
    Public motiondetection As Integer
    Public inputs As Integer
    Public outputs As Integer
    Public audiomode As Integer
    Public customstreams As Integer
    Public autotracking As Integer
    Public patrolling As Integer
    Public relativezoom As Integer
    Public fakevideo As Integer
    Public virtualports As Integer
    Public sharedtypeid As Integer
    Public authtype As AuthTypes
    Public analytics As AnalyticFlags
End Class
