' Keeps a ring of up to 512 media samples that, after each PassSample, is either empty or starts
' at a video key frame and stays within the time span and byte total given to Setup. Flush2 then
' empties the ring oldest first, optionally offering each sample to FlushSample listeners. Until
' Setup runs, both limits are zero, so any sample with a nonzero size is dropped at once.
Imports atscommon
Imports atstiming

Public Class cSampleBuffer
    Public Event FlushSample(ByVal sample As cSample, ByVal remaining As Integer, ByRef accepted As Boolean)


    Public samplecount As Integer
    Private Const MAXSAMPLES As Integer = 512

    Private maxduration As Long
    Private maxsize As Integer

    Private fifobuffer(0 To MAXSAMPLES - 1) As cSample
    Private firstindex As Integer
    Private lastindex As Integer = -1


    Private actualduration As Long
    Private actualsize As Integer

    Public Sub Setup(ByVal duration As Integer, ByVal size As Integer)
        ' Kept in ticks, at 10,000 per millisecond, because PassSample compares it with
        ' differences of absolutetimestamp; for example, 480 becomes 4,800,000.
        maxduration = duration * TimeSpan.TicksPerMillisecond
        maxsize = size

    End Sub

    Public Sub PassSample(ByVal sample As cSample)

        ' make room
        If samplecount = MAXSAMPLES Then
            ' With the ring full, the oldest sample is dropped, and then every following sample up
            ' to the next key frame, so the new sample never overwrites a live slot; if no key
            ' frame remains, the ring empties.
            Do
                actualsize -= fifobuffer(firstindex).size
                fifobuffer(firstindex) = Nothing
                samplecount -= 1

                If samplecount = 0 Then
                    firstindex = 0
                    lastindex = -1

                    Exit Do
                End If

                firstindex += 1
                If firstindex = MAXSAMPLES Then firstindex = 0

            Loop Until fifobuffer(firstindex).specialvideokeyframe ' deleted data until a video key frame reached
        End If

        lastindex += 1
        If lastindex = MAXSAMPLES Then lastindex = 0

        fifobuffer(lastindex) = sample

        samplecount += 1

        ' make room
        actualduration = fifobuffer(lastindex).absolutetimestamp - fifobuffer(firstindex).absolutetimestamp
        actualsize += fifobuffer(lastindex).size
        ' The loop bound is read once, so at most samplecount samples are dropped, and the last
        ' drop empties the ring. Example: with a 2 s limit, a key frame at 0 s, another at 1.5 s
        ' and a new sample at 2.5 s, the span is too long, so samples are dropped up to the 1.5 s
        ' key frame, leaving a 1 s span.
        For i As Integer = 0 To samplecount - 1
            If actualduration <= maxduration And actualsize <= maxsize And fifobuffer(firstindex).specialvideokeyframe Then Exit For

            actualsize -= fifobuffer(firstindex).size
            fifobuffer(firstindex) = Nothing
            samplecount -= 1

            If samplecount = 0 Then
                firstindex = 0
                lastindex = -1

                Exit For
            End If

            firstindex += 1
            If firstindex = MAXSAMPLES Then firstindex = 0

            actualduration = fifobuffer(lastindex).absolutetimestamp - fifobuffer(firstindex).absolutetimestamp
        Next


    End Sub

    ''' <summary>
    ''' With raise False, this only clears the ring and returns False. When a listener leaves
    ''' accepted False, raising stops until the next key frame. The result is True only when the
    ''' last key frame raised, and each sample raised after it, were accepted; accepted is not reset
    ''' between raises.
    ''' </summary>
    Public Function Flush2(ByVal raise As Boolean) As Boolean
        Dim fi As Integer = firstindex
        Dim reject As Boolean = False
        Dim accepted As Boolean
        Dim issuspended As Boolean
        For i As Integer = 0 To samplecount - 1
            If raise Then
                If fifobuffer(fi).specialvideokeyframe Then
                    issuspended = False
                    reject = True
                End If

                If Not issuspended Then
                    ' remaining counts the samples that still follow this one; for example, it is
                    ' 4 for the first of five.
                    RaiseEvent FlushSample(fifobuffer(fi), samplecount - i - 1, accepted)
                    If Not accepted Then
                        issuspended = True
                        reject = False
                    End If
                End If

            End If

            fifobuffer(fi) = Nothing
            fi += 1
            If fi = MAXSAMPLES Then fi = 0

        Next

        firstindex = 0
        lastindex = -1
        samplecount = 0
        actualsize = 0

        Return reject

    End Function


End Class
