Imports atscommon

Partial Public Class cAudioParser

    ''' <summary>
    ''' A new audio sample of 28 + payloadsize bytes, its header written as the MJPEG parsers write
    ''' theirs (host byte order): 0-1 start code 204,204; 2-3 mediatype * 256 + subtype; 4-5 device
    ''' id; 6-13 absolute time; 14-17 total size; 18-25 relative time; 26-27 stay zero.
    ''' </summary>
    Protected Function newaudiosample(ByVal subtype As AudioSubTypeEnum, ByVal payloadsize As Integer) As cSample

        Dim sample As New cSample
        sample.deviceid = deviceid
        sample.absolutetimestamp = timer.GetAbsoluteTimeStamp()
        sample.relativetimestamp = timer.GetRelativeTimeStamp()
        sample.size = 28 + payloadsize
        sample.mediatype = MediaTypeEnum.AUDIO
        sample.mediasubtype = subtype
        sample.specialdatasize = sample.size
        ReDim sample.samplebuffer(sample.size - 1)

        With sample
            .samplebuffer(0) = 204
            .samplebuffer(1) = 204
            Buffer.BlockCopy(BitConverter.GetBytes(CShort(.mediatype * 256 + .mediasubtype)), 0, .samplebuffer, 2, 2)
            Buffer.BlockCopy(BitConverter.GetBytes(.deviceid), 0, .samplebuffer, 4, 2)
            Buffer.BlockCopy(BitConverter.GetBytes(.absolutetimestamp), 0, .samplebuffer, 6, 8)
            Buffer.BlockCopy(BitConverter.GetBytes(.size), 0, .samplebuffer, 14, 4)
            Buffer.BlockCopy(BitConverter.GetBytes(.relativetimestamp), 0, .samplebuffer, 18, 8)
        End With
        Return sample

    End Function

End Class
