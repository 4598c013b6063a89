Imports atscommon

Partial Public Class cPanasonicAudioParser

    ''' <summary>One part: extractedvalue payload bytes at 28.</summary>
    Private Sub createsample()
        audiosample = newaudiosample(audiosubtype, extractedvalue)
    End Sub

End Class
