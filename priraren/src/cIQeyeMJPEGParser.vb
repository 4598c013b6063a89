' Parses an IQeye multipart JPEG stream into samples. mjpegdatacallback is a state machine keyed
' on readtype that keeps its position between calls, so any piece of a part can be split across
' chunks. For each part it matches the fixed header byte by byte and reads the decimal length up
' to CR. It then skips bytes until the first 255, where JPEG data begins, copies that many bytes
' into the sample built by createsample, fires the sample, and skips CR/LF before the next header.
' Any mismatch sets parseerror and abandons the chunk. SetCustomVideoParamsEx builds the request
' path in page1.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading
Imports atscomm
Imports atscommon.cCommon
Imports atstiming


Public Class cIQeyeMJPEGParser
    Inherits cMJPEGParser

    ''' <summary>
    ''' The length line may hold at most 12 characters, so a CR must arrive by the 13th.
    ''' </summary>
    Private Const MAXTEXTLENGTH As Integer = 12

    Private newsample As atscommon.cSample
    ''' <summary>
    ''' Holds the one expected part header, ending just before the length digits. headerindex stays
    ''' 0 because there is only this entry.
    ''' </summary>
    Private headerlines() As String
    Private headerbytes() As cBytes
    Private headerindex As Integer
    Private readtype As Integer '0=read header; 1=read length; 2=read picture data; 3=read trailer; 4=read padding
    ''' <summary>
    ''' Progress within the current phase: header bytes matched, length characters read, or image
    ''' bytes copied.
    ''' </summary>
    Private readoffset As Integer
    ''' <summary>
    ''' Collects the length digits until CR. extractedvalue holds the parsed image size in bytes.
    ''' </summary>
    Private extractedtext As String
    Private extractedvalue As Integer

    Public Sub New(address As String, username As String, password As String, _
                   timeout As Integer, usessl As Integer, deviceid As Short, deviceport As Integer, _
                   virtualport As Integer, timer As cTimer _
               )

        'base class
        MyBase.New(address, username, password, _
                   timeout, usessl, deviceid, deviceport, _
                   virtualport, timer, False, False _
                   )

        ReDim headerlines(0 To 0)
        ReDim headerbytes(0 To 0)
        headerlines(0) = "--ImageSeparator" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: "
        headerbytes(0) = New cBytes
        headerbytes(0).bytes = Encoding.ASCII.GetBytes(headerlines(0))
    End Sub

    Public Overrides Sub SetCustomVideoParamsEx(resolutionwidth As Integer, resolutionheight As Integer, framerate As Integer, compression As Integer, rotation As Integer)
        Dim param As String
        Dim resolution As String, rate As String, comp As String

        ' A comparison with Nothing on Integer compares with 0, so all-zero arguments select the
        ' plain push page.
        If resolutionwidth = Nothing And resolutionheight = Nothing And framerate = Nothing And compression = Nothing And rotation = Nothing Then
            page1 = "/now.jpg?snap=spush"
            Return
        End If
        resolution = "" : rate = "" : comp = ""
        ' Only the width is sent, but the height must also be positive.
        If resolutionwidth > 0 And resolutionheight > 0 Then
            resolution = "Ds=" & cConvert.ToString(resolutionwidth)
        End If
        If framerate > 0 Then
            ' Appends the frame interval in seconds, rounded to two places; a framerate of 4 gives
            ' 0.25.
            rate = "snap=spush" & cConvert.ToString(Math.Round(1 / framerate, 2))
        Else
            rate = "snap=spush"
        End If
        If compression > 0 Then
        End If
        If rotation > 0 Then
        End If

        param = rate
        ' For example, width 640 and framerate 4 give "/now.jpg?snap=spush0.25&Ds=640".
        page1 = "/now.jpg?" & param
        If resolution <> "" Then
            page1 &= "&" & resolution
        End If
    End Sub

    Protected Overrides Sub mjpegdatacallback(data() As Byte, datasize As Integer)
        Dim n As Integer, n1 As Integer, length As Integer, c1 As String, c As Byte

        'base class
        If startflag = True Then
            startflag = False
            headerindex = 0
            readtype = 0 'read header
            readoffset = 0
            extractedtext = ""
        End If


' n indexes the current chunk. Each case consumes what it can and may switch readtype, and the
' jump at the end repeats until the chunk is used up.
nextdata:
        Select Case readtype
            Case 0 'read header
                ' Compares only the bytes available. readoffset carries a partial match into the
                ' next chunk.
                length = headerbytes(headerindex).bytes.Length - readoffset
                If datasize - n < length Then length = datasize - n
                For n1 = 0 To length - 1
                    If data(n + n1) <> headerbytes(headerindex).bytes(readoffset + n1) Then
                        parseerror = True
                        Return
                    End If
                Next
                n += length
                readoffset += length
                If readoffset = headerbytes(headerindex).bytes.Length Then
                    If headerindex = 0 Then
                        readoffset = 0
                        readtype = 1 'read length
                    End If
                End If

            Case 1 'read length
                length = datasize - n
                For n1 = 0 To length - 1
                    c1 = Chr(data(n))
                    readoffset += 1
                    n += 1
                    ' readoffset counts the CR too, so "5000" plus CR is 5 characters. A 13th
                    ' character that is not CR is an error.
                    If readoffset = MAXTEXTLENGTH + 1 Then
                        If c1 <> vbCr Then
                            parseerror = True
                            Return
                        End If
                    End If
                    If c1 = vbCr Then
                        If ParseValue(extractedtext.Trim, extractedvalue) = False Then
                            parseerror = True
                            Return
                        End If
                        extractedtext = ""
                        ' Accepts sizes from 1 byte up to 20971520 bytes (20 MiB).
                        If extractedvalue < 1 Or extractedvalue > 20971520 Then
                            parseerror = True
                            Return
                        End If
                        createsample()
                        readoffset = 0
                        ' Goes to the padding skip rather than straight to the data, which drops
                        ' the LF, any blank line and every byte before the first 255.
                        readtype = 4
                        Exit For
                    Else
                        extractedtext &= c1
                    End If
                Next

            Case 2 'read data
                length = extractedvalue - readoffset
                If datasize - n < length Then length = datasize - n
                ' The image lands after the 28-byte header written by createsample.
                System.Buffer.BlockCopy(data, n, newsample.samplebuffer, readoffset + 28, length)
                readoffset += length
                n += length
                If readoffset = extractedvalue Then
                    firesample(deviceid, newsample)
                    readoffset = 0
                    readtype = 3
                End If

            Case 3 'read trailer
                length = datasize - n
                For n1 = 0 To length - 1
                    c = data(n)
                    ' The first byte that is not LF or CR is left unconsumed, so the header match
                    ' starts on it.
                    If Not c = 10 And Not c = 13 Then
                        readoffset = 0
                        readtype = 0
                        headerindex = 0
                        Exit For
                    End If
                    n += 1
                Next

            Case 4 'read padding data
                length = datasize - n
                For n1 = 0 To length - 1
                    c = data(n)
                    ' The 255 byte is left unconsumed, so case 2 copies it as the first image
                    ' byte.
                    If c = 255 Then
                        readoffset = 0
                        readtype = 2
                        Exit For
                    End If
                    n += 1
                Next
        End Select
        If n <> datasize Then GoTo nextdata
    End Sub

    ''' <summary>
    ''' Builds a buffer of 28 header bytes plus the image; a 5000-byte image gives size 5028. Bytes
    ''' 0-1 are 204, 2-3 are typeid 1, 4-5 are the device id, 6-13 are the absolute timestamp, 14-17
    ''' are the total size and 18-25 are the relative timestamp. Bytes 26-27 stay zero. BitConverter
    ''' writes each value in the machine's byte order.
    ''' </summary>
    Private Sub createsample()
        Dim ts As Int64, absolute As Int64, size As Integer
        Dim typeid As Short, operationid As Short
        Const INITSIZE As Integer = 28

        newsample = New atscommon.cSample
        newsample.deviceid = deviceid
        newsample.absolutetimestamp = timer.GetAbsoluteTimeStamp
        newsample.relativetimestamp = timer.GetRelativeTimeStamp
        newsample.size = INITSIZE + extractedvalue
        newsample.mediatype = 0
        newsample.mediasubtype = 1
        newsample.specialdatasize = newsample.size
        ' Each JPEG decodes on its own, so every sample is marked as a keyframe.
        newsample.specialvideokeyframe = True

        ReDim newsample.samplebuffer(0 To newsample.size - 1)

        With newsample
            .samplebuffer(0) = 204 'cc
            .samplebuffer(1) = 204 'cc

            typeid = 1
            System.Buffer.BlockCopy(BitConverter.GetBytes(typeid), 0, .samplebuffer, 2, 2)

            operationid = .deviceid
            System.Buffer.BlockCopy(BitConverter.GetBytes(operationid), 0, .samplebuffer, 4, 2)

            absolute = .absolutetimestamp
            System.Buffer.BlockCopy(BitConverter.GetBytes(absolute), 0, .samplebuffer, 6, 8)

            size = .size
            System.Buffer.BlockCopy(BitConverter.GetBytes(size), 0, .samplebuffer, 14, 4)

            ts = .relativetimestamp
            System.Buffer.BlockCopy(BitConverter.GetBytes(ts), 0, .samplebuffer, 18, 8)
        End With

    End Sub

    Private Class cBytes
        Public bytes() As Byte
    End Class
End Class
