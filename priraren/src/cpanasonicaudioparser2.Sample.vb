Imports atscommon

Partial Public Class cPanasonicAudioParser2

    ''' <summary>
    ''' One part: extractedvalue payload bytes at 28. The sample is made before the part's type
    ''' line is read; the only type this stream accepts is G.726 (any other is a parse error
    ''' before the sample leaves), so that is the subtype written.
    ''' </summary>
    Private Sub createsample()
        audiosample = newaudiosample(AudioSubTypeEnum.G726_ADPCM, extractedvalue)
    End Sub

End Class
