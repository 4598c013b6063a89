''' <summary>
''' Receiver of the programming interface's network events. The service only declares a field of
''' this type; nothing in the program creates one.
''' </summary>
Public Class cAPINetReceiver
End Class
