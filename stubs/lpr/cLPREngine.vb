''' <summary>
''' Stand-in for the commercial licence-plate recognition engine (no part of the program; the
''' engine is not rebuilt): the add-on the service loads from its lpr folder as lprengine.dll. It
''' reads no image: the plate that device N's frames show is the text of plateN.txt in that
''' folder (none while the file is missing or empty), and each frame the service hands it is
''' reported as that plate, an "L" sentence. Frames reach it only while the engine holds a
''' licence for recognition; like a licence server, the stand-in holds none, so it recognises
''' nothing the service hands it.
''' </summary>
Public Class cLPREngine
    Inherits drasario.cLPREngineBase

    Private ReadOnly platefolder As String

    Public Sub New(ByVal datafolder As String)
        MyBase.New(datafolder)
        platefolder = datafolder
    End Sub

    ''' <summary>
    ''' The sentence's words: L, tag, plate, zone, confidence, source type (0, the matrix), extra
    ''' information, confidence tag, reliability, remote server, extra code, last occurrence.
    ''' </summary>
    Protected Overrides Sub recognize(ByVal deviceid As Short, ByVal bitmap() As Byte, ByVal repeat As Integer)
        Dim plate As String
        Try
            plate = IO.File.ReadAllText(IO.Path.Combine(platefolder, "plate" & cConvert.ToString(deviceid) & ".txt")).Trim()
        Catch ex As IO.IOException
            Return
        End Try
        If plate = "" Then Return
        report(deviceid, mStrings.AJoin(1, mStrings.AJoin(0, "L", "1", plate, "0", "1000", "0", "", "0", "0", "0", "0", cConvert.ToString(Date.UtcNow.ToFileTimeUtc()))))
    End Sub

End Class
