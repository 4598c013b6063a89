' Replays one JPEG file as an MJPEG video source. SetCustomVideoParamsEx loads the file into
' jpegdata, and Attach then starts a timer only if that load worked. On each tick the image gets a
' 28-byte header and goes out through firesample. Data from the real MJPEG connection is dropped.
Imports System.IO
Imports System.Threading

Imports atscommon
Imports atscomm.cConvert
Imports atstiming

Public Class cFakeMJPEGParser
    Inherits cMJPEGParser
    
    Private Const FAKEFILE As String = "fake.jpg"
    Private Const FAKEFPM As Integer = 20
    ''' <summary>
    ''' Files of 0 bytes or over 51200 bytes are rejected.
    ''' </summary>
    Private Const FAKEMAXSIZE As Integer = 51200

#Region "Properties"
    Private fakepath As String
#End Region

#Region "State machine variables"
    ''' <summary>
    ''' Nothing means no usable image is loaded, and Attach then does nothing.
    ''' </summary>
    Private jpegdata() As Byte
    Private jpegdatasize As Integer
    Private newsample As cSample
    Private fpmtimer As Threading.Timer
#End Region

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, _
            ByVal deviceid As Short, ByVal deviceport As Integer, ByVal timer As cTimer, ByVal fakepath As String)

        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, 0, timer, False, False)

        Me.fakepath = fakepath
    End Sub

    Public Overrides Sub Attach()

        Dim period As Integer

        If Me.jpegdata Is Nothing Then
            Return
        End If

        ' A sample every 3000 ms, with the first one also after 3000 ms.
        period = 3000
        fpmtimer = New Threading.Timer(AddressOf Me.fakemjpegdatacallback, Nothing, period, period)

    End Sub

    Public Overrides Sub Detach()

        If Me.fpmtimer IsNot Nothing Then
            ' The timer is stopped first so no further ticks are scheduled before Dispose.
            Me.fpmtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            Me.fpmtimer.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' All video parameters are ignored; the call only reloads the image file.
    ''' </summary>
    Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

        Dim closeflag As Boolean
        Dim fstream As FileStream, jpegdatasize As Integer

        ' Cleared first so that any failed load leaves Attach without an image.
        jpegdata = Nothing

        Try
            ' The path is a plain concatenation, so fakepath needs its trailing separator: "C:\x\"
            ' gives "C:\x\fake.jpg".
            fstream = New FileStream(Me.fakepath + FAKEFILE, FileMode.Open, FileAccess.Read, FileShare.None)
        Catch ex As Exception
            Return
        End Try

        Try
            ' CInt throws for files over Integer range, which marks the stream for closing.
            jpegdatasize = CInt(fstream.Length)
        Catch ex As Exception
            closeflag = True
        End Try

        If (jpegdatasize = 0) Or (jpegdatasize > FAKEMAXSIZE) Then
            closeflag = True
        End If

        If closeflag Then
            Try
                fstream.Close()
            Catch ex As Exception
            End Try
        Else
            ReDim jpegdata(0 To jpegdatasize - 1)

            Try
                ' A short read counts as a failure and discards the buffer.
                If fstream.Read(jpegdata, 0, jpegdatasize) <> jpegdatasize Then
                    closeflag = True
                End If
            Catch ex As Exception
                closeflag = True
            End Try

            If closeflag Then
                jpegdata = Nothing
            Else
                ' The local jpegdatasize shadows the field, so the field is updated only after a
                ' complete read.
                Me.jpegdatasize = jpegdatasize
            End If

            Try
                fstream.Close()
            Catch ex As Exception
            End Try
        End If

    End Sub

#Region "Callback handlers"

    Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Return
    End Sub

#End Region

#Region "FAKE MJPEG"

    ''' <summary>
    ''' Runs on a timer thread; if building the sample throws, that tick is skipped.
    ''' </summary>
    Private Sub fakemjpegdatacallback(ByVal state As Object)
        Try
            createsample()
        Catch ex As Exception
            Return
        End Try
        firesample(deviceid, newsample)
    End Sub

    ''' <summary>
    ''' Header layout: bytes 0-1 are &amp;HCC, 2-3 the Short 1, 4-5 deviceid, 6-13 the absolute
    ''' timestamp, 14-17 the total size, 18-25 the relative timestamp, and 26-27 stay zero. A
    ''' 20000-byte image gives size 20028 with the image at offset 28.
    ''' </summary>
    Private Sub createsample()

        Dim s As Integer
        Dim ts As Long
        Dim tus As Short

        ' A new cSample is made on each tick, so a sample already passed to firesample is not
        ' reused.
        newsample = New cSample
        With newsample
            .deviceid = deviceid
            .absolutetimestamp = timer.GetAbsoluteTimeStamp
            .relativetimestamp = timer.GetRelativeTimeStamp
            .size = Me.jpegdatasize + 28
            .mediatype = 0          ' Video
            .mediasubtype = 1       ' MJPEG
            .specialdatasize = .size
            .specialvideokeyframe = True
            ReDim .samplebuffer(0 To .size - 1)
        End With

        With newsample
            .samplebuffer(0) = &HCC
            .samplebuffer(1) = &HCC
            tus = 1
            ' BitConverter writes in the machine's byte order.
            Buffer.BlockCopy(BitConverter.GetBytes(tus), 0, .samplebuffer, 2, 2)
            tus = .deviceid
            Buffer.BlockCopy(BitConverter.GetBytes(tus), 0, .samplebuffer, 4, 2)
            ts = .absolutetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(ts), 0, .samplebuffer, 6, 8)
            s = .size
            Buffer.BlockCopy(BitConverter.GetBytes(s), 0, .samplebuffer, 14, 4)
            ts = .relativetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(ts), 0, .samplebuffer, 18, 8)
        End With

        Buffer.BlockCopy(Me.jpegdata, 0, Me.newsample.samplebuffer, 28, Me.jpegdatasize)

    End Sub

#End Region

End Class
