''' <summary>
''' Defines transport flags that combine by bit-or, plus a class of public fields for RTP counters.
''' </summary>
Public Enum RTPTransport

    RTPOVERUDP = 1
    RTPOVERRTSP = 2
    RTSPOVERHTTP = 4
    udp = RTPOVERUDP
    tcp = RTPOVERRTSP
    ''' <summary>
    ''' 2 Or 4 gives 6, so both the RTSP and HTTP bits are set.
    ''' </summary>
    http = RTPOVERRTSP Or RTSPOVERHTTP
    ATSONRTSPTCP = RTPOVERRTSP
End Enum
Module mCommon
    Public Class cRTPStats

        Public isinitialized As Boolean
        Public packetsreceived As Int64
        Public packetsexpected As Int64
        Public highestsequenceex As Int64
        Public jitter As UInt32
        Public sequencehigh As Int32
        Public sequencecycle As UInt16

    End Class

End Module
