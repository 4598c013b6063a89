Imports atscommon

Partial Public Class cNORTEVIOAudioParser

    ''' <summary>size payload bytes at 28.</summary>
    Private Sub createsample(ByVal size As Integer)
        audiosample = newaudiosample(audiosubtype, size)
    End Sub

End Class
