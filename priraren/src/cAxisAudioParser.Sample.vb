Option Strict On
Option Explicit On

Imports atscommon

Partial Public Class cAxisAudioParser

    ''' <summary>
    ''' G.711/G.726: size payload bytes at 28. AAC: byte 28 holds the config length, the config
    ''' bytes follow, then the size frame bytes.
    ''' </summary>
    Private Sub createsample(ByVal size As Integer)

        Select Case audiosubtype
            Case AudioSubTypeEnum.m_d_S_PCMAXLAW, AudioSubTypeEnum.m_d_S_PCMULAW, AudioSubTypeEnum.m_d_S_L16PCM
                audiosample = newaudiosample(audiosubtype, size)
            Case Else
                audiosample = newaudiosample(audiosubtype, 1 + savedaudiotypesize + size)
                audiosample.samplebuffer(28) = CByte(savedaudiotypesize)
                Buffer.BlockCopy(savedaudiotype, 0, audiosample.samplebuffer, 29, savedaudiotypesize)
        End Select

    End Sub

End Class
