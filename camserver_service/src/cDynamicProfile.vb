''' <summary>
''' One ONVIF media profile of a dynamic device: id is its 1-based position in the camera's
''' profile list, token and name are the camera's.
''' </summary>
Public Class cDynamicProfile
    Public id As Integer
    Public token As String
    Public name As String
End Class
