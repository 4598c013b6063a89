''' <summary>State of an asynchronous send that is resent from sent until all bytes are out.</summary>
Public Class cSendState
    Public socket As Socket
    Public bytes As Byte()
    Public sent As Integer
End Class
