''' <summary>
''' Stand-in for the commercial licence-plate recognition engine (no part of the program; the
''' engine is not rebuilt): the add-on the service loads from its lpr folder as lprengine.dll.
''' Frames reach it only while the engine holds a licence for recognition; like a licence server,
''' the stand-in holds none, and it recognises nothing the service hands it.
''' </summary>
Public Class cLPREngine
    Inherits drasario.cLPREngineBase

    Public Sub New(ByVal datafolder As String)
        MyBase.New(datafolder)
    End Sub

End Class
