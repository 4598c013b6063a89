Imports System.Globalization
Imports System.Threading

''' <summary>An event source found by a device's event engine (ONVIF topic and its parameters).</summary>
Public Class cDynamicEventSource
    Public fullname As String
    Public sourceparameters As New Dictionary(Of String, String)
    Public dataparameters As New Dictionary(Of String, String)
End Class

Public Class cDeviceSourceHelp
    ''' <summary>The event source of digital input 1..8.</summary>
    Public Shared Function GetSourceForInput(ByVal input As Integer) As DeviceSource
        Return CType(DeviceSource.Input1 + input - 1, DeviceSource)
    End Function
End Class

''' <summary>A thread that runs a callback with its state in a chosen apartment.</summary>
Public Class cParametrizedThread
    Private callback As ParameterizedThreadStart
    Private state As Object
    Public ApartmentState As ApartmentState = ApartmentState.MTA

    Public Sub New(ByVal callback As ParameterizedThreadStart, ByVal state As Object)
        Me.callback = callback
        Me.state = state
    End Sub

    Public Sub Start()
        Dim thread As New Thread(callback)
        Try
            thread.SetApartmentState(ApartmentState)
        Catch ex As PlatformNotSupportedException
        End Try
        thread.IsBackground = True
        thread.Start(state)
    End Sub
End Class

''' <summary>A dotted version major.minor.build.</summary>
Public Class cVersion
    Implements IComparable(Of cVersion)

    Public major As Integer
    Public minor As Integer
    Public build As Integer

    Public Sub New(ByVal major As Integer, ByVal minor As Integer, ByVal build As Integer)
        Me.major = major
        Me.minor = minor
        Me.build = build
    End Sub

    ''' <summary>Missing or non-numeric parts read as 0.</summary>
    Public Shared Function FromString(ByVal text As String) As cVersion
        Dim parts() As Integer = {0, 0, 0}
        If text IsNot Nothing Then
            Dim items() As String = text.Trim().Split("."c)
            For i As Integer = 0 To Math.Min(2, items.Length - 1)
                Integer.TryParse(items(i), NumberStyles.None, CultureInfo.InvariantCulture, parts(i))
            Next
        End If
        Return New cVersion(parts(0), parts(1), parts(2))
    End Function

    ''' <summary>-1, 0 or 1 as this version is lower, equal or higher.</summary>
    Public Function CompareTo(ByVal other As cVersion) As Integer Implements IComparable(Of cVersion).CompareTo
        If major <> other.major Then Return Math.Sign(major - other.major)
        If minor <> other.minor Then Return Math.Sign(minor - other.minor)
        Return Math.Sign(build - other.build)
    End Function
End Class

''' <summary>
''' Thins video to a frame rate; audio always passes. A frame passes when its slot has come and
''' it is a keyframe or the frames before it since the last keyframe all passed, so every frame
''' kept can be decoded. A rate of 0 or less keeps everything.
''' </summary>
Public Class cFrameFilter
    Private interval As Long
    Private nexttimestamp As Long
    Private chainintact As Boolean

    Public Sub New(ByVal framerate As Integer)
        If framerate > 0 Then interval = 10000000L \ framerate
    End Sub

    Public Function Filter(ByVal sample As cSample) As Boolean
        If interval = 0 OrElse sample.mediatype <> MediaTypeEnum.VIDEO Then Return True
        Dim key As Boolean = cCommon.IsKeyFrame(CType(sample.mediasubtype, VideoSubTypeEnum))
        If (key OrElse chainintact) AndAlso sample.absolutetimestamp >= nexttimestamp Then
            nexttimestamp = sample.absolutetimestamp + interval
            chainintact = True
            Return True
        End If
        chainintact = False
        Return False
    End Function
End Class
