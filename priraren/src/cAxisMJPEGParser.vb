Option Strict On
Option Explicit On

Imports atscomm
Imports atscommon
Imports atscommon.cCommon
Imports atstiming
Imports atsvbpower.cVBPower
Imports System.Text

''' <summary>
''' Strict parser: every header byte must match the expected text exactly. An extra or reordered
''' header line sets parseerror.
''' </summary>
Public Class cAxisMJPEGParser
  Inherits cMJPEGParser

  'Constants.
  Private Const MAXTEXTLENGTH As Integer = 12

  'Variables.
  Private newsample As cSample
  ''' <summary>
  ''' Index 0 is the boundary up to the length value, 1 is CRLF CRLF before the image, 2 is CRLF
  ''' after it.
  ''' </summary>
  Private headerlines(2) As String
  Private headerbytes(2) As cBytes
  Private headerindex As Integer
  Private readtype As Integer
  Private readoffset As Integer
  'Variables used during custom mjpeg text parsing.
  Private extractedtext As String
  Private extractedvalue As Integer

  Private Class cBytes
    Public bytes() As Byte
  End Class

  Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer, ByVal virtualport As Integer, ByVal timer As cTimer)

    MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, virtualport, timer, False, False)

    'Boundary header followed by the size text.
    headerlines(0) = "--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: "
    headerbytes(0) = New cBytes
    headerbytes(0).bytes = Encoding.ASCII.GetBytes(headerlines(0))

    'Header terminator before the image.
    headerlines(1) = vbCrLf & vbCrLf
    headerbytes(1) = New cBytes
    headerbytes(1).bytes = Encoding.ASCII.GetBytes(headerlines(1))

    'Line terminator after the image.
    headerlines(2) = vbCrLf
    headerbytes(2) = New cBytes
    headerbytes(2).bytes = Encoding.ASCII.GetBytes(headerlines(2))

  End Sub

  ''' <summary>
  ''' If all values are 0, the default path is used. Otherwise only positive values become query
  ''' parameters. Port 1 with virtualport 3, 640x480 and 10 fps gives
  ''' "/axis-cgi/mjpg/video.cgi?camera=3&amp;resolution=640x480&amp;fps=10".
  ''' </summary>
  Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

    'NOTE: 0 indicates an unused value.

    Dim portindex As Integer

    'Use the virtual port for the first device port.
    portindex = deviceport
    ' Only device port 1 is replaced by the virtual port.
    If portindex = 1 AndAlso virtualport > 0 Then portindex = virtualport

    'Handle the default case.
    If resolutionwidth = 0 And resolutionheight = 0 And framerate = 0 And compression = 0 And rotation = 0 Then
      'Default.
      page1 = "/mjpg/" & cConvert.ToString(portindex) & "/video.mjpg"
      Exit Sub
    End If

    Dim resolution As String = String.Empty
    Dim fps As String = String.Empty
    Dim compress As String = String.Empty
    Dim rotate As String = String.Empty

    'Set the value.
    If resolutionwidth > 0 And resolutionheight > 0 Then
      ' Both width and height must be positive. One alone is dropped.
      resolution = "resolution=" & cConvert.ToString(resolutionwidth) & "x" & cConvert.ToString(resolutionheight)
    End If

    'Set the value.
    If framerate > 0 Then fps = "fps=" & cConvert.ToString(framerate)

    'Set the value.
    If compression > 0 Then compress = "compression=" & cConvert.ToString(compression)

    'Check the value.
    If rotation > 0 Then

      ' 0 already means unused, so 1 is the value that sends rotation=0. Other positive values
      ' pass through unchanged.
      If rotation = 1 Then
        rotate = "rotation=0"
      Else
        rotate = "rotation=" & cConvert.ToString(rotation)
      End If

    End If

    page1 = "/axis-cgi/mjpg/video.cgi?camera=" & cConvert.ToString(portindex)
    If resolution <> String.Empty Then page1 += "&" & resolution
    If fps <> String.Empty Then page1 += "&" & fps
    If compress <> String.Empty Then page1 += "&" & compress
    If rotate <> String.Empty Then page1 += "&" & rotate

  End Sub

  ''' <summary>
  ''' Cycle per image: header 0, size text, header 1, image bytes, header 2, then back to header
  ''' 0. Every state can pause at a chunk end and resume on the next call.
  ''' </summary>
  Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    If startflag Then
      'Expecting an initial sample.
      startflag = False
      headerindex = 0
      readtype = 0
      readoffset = 0
      extractedtext = String.Empty
    End If

    'type 0: skip over a header.
    'type 1: parse the size text up to \r.
    'type 2: extract the image.
    Dim cptr As Integer

    Do

      Select Case readtype

        Case 0
          'Skip the header.

          'Determine the header size.
          'NOTE: 0 indicates the boundary header.
          'NOTE: 1 indicates the header terminator.
          'NOTE: 2 indicates the line terminator after the image.
          Dim copysize As Integer = headerbytes(headerindex).bytes.Length - readoffset

          If (datasize - cptr) < copysize Then copysize = datasize - cptr

          'Check the header data.
          Dim i As Integer
          For i = 0 To copysize - 1
            ' Compared against the stored offset, so a header split across chunks still matches
            ' byte for byte.
            If data(cptr + i) <> headerbytes(headerindex).bytes(readoffset + i) Then
              parseerror = True
              Exit Sub
            End If
          Next i

          'Move the offsets.
          cptr += copysize
          readoffset += copysize

          'If the header is done then change to the next type.
          If readoffset = headerbytes(headerindex).bytes.Length Then

            If headerindex = 0 Then
              readoffset = 0
              readtype = 1
            End If

            If headerindex = 1 Then
              readoffset = 0
              readtype = 2
            End If

            If headerindex = 2 Then
              readoffset = 0
              readtype = 0
              headerindex = 0
            End If

          End If

        Case 1
          'Parse the size text.

          Dim copysize As Integer = datasize - cptr
          Dim textchar As String

          'Parse one character at a time until \r is found.
          Dim i As Integer
          For i = 0 To copysize - 1

            textchar = Chr(data(cptr))
            readoffset += 1
            cptr += 1

            'If MAXTEXTLENGTH is exceeded then abort.
            If readoffset = MAXTEXTLENGTH + 1 AndAlso textchar <> vbCr Then
              parseerror = True
              Exit Sub
            End If

            If textchar = vbCr Then

              'Check the result.
              If ParseValue(extractedtext.Trim, extractedvalue) = False Then
                parseerror = True
                Exit Sub
              End If

              ' extractedvalue stays set because createsample and the image state read it.
              extractedtext = String.Empty

              'Check the image size.
              If extractedvalue < 1 Or extractedvalue > 20971520 Then
                parseerror = True
                Exit Sub
              End If

              'In all cases create a sample.
              createsample()

              'Change the state and the header index.
              readoffset = 0
              ' Header 1 starts with the CR just consumed, so cptr steps back one byte to let it
              ' be matched there.
              readtype = 0
              headerindex = 1

              'Back up the index. Do not lose any data byte.
              cptr -= 1

              'Need to exit text processing since process may have changed.
              Exit For

            Else
              'Append and continue.
              extractedtext &= textchar
            End If

          Next i

        ' The image may arrive over many chunks. readoffset tracks the bytes copied so far.
        Case 2
          'Parse the image.

          'Determine how much data is expected.
          Dim copysize As Integer = extractedvalue - readoffset

          'Do not read outside the buffer.
          If (datasize - cptr) < copysize Then copysize = datasize - cptr

          'Copy the image packet.
          Buffer.BlockCopy(data, cptr, newsample.samplebuffer, readoffset + 28, copysize)

          'Move the offsets.
          readoffset += copysize
          cptr += copysize

          If readoffset = extractedvalue Then

            'Image is done.
            'Send the sample.
            firesample(deviceid, newsample)

            'Change the state.
            readoffset = 0
            readtype = 0
            headerindex = 2

          End If

      End Select

    Loop While cptr <> datasize

  End Sub

  ''' <summary>
  ''' 28-byte header, with values in host byte order: 0-1 start code, 2-3 version, 4-5 device id,
  ''' 6-13 absolute time, 14-17 size, 18-25 relative time. Bytes 26-27 stay zero.
  ''' </summary>
  Private Sub createsample()

    newsample = New cSample

    'All fields must be populated.
    newsample.deviceid = deviceid
    newsample.absolutetimestamp = timer.GetAbsoluteTimeStamp()
    newsample.relativetimestamp = timer.GetRelativeTimeStamp()
    ' Size includes the header, so a 10000-byte image gives 10028.
    newsample.size = 28 + extractedvalue
    newsample.mediatype = 0
    newsample.mediasubtype = 1
    newsample.specialdatasize = newsample.size
    newsample.specialvideokeyframe = True
    ReDim newsample.samplebuffer(newsample.size - 1)

    'Create the sample buffer.
    Dim intvalue As Integer
    Dim longvalue As Long
    Dim shortvalue As Short
    With newsample

      'Write the start code.
      .samplebuffer(0) = 204
      .samplebuffer(1) = 204

      'Write the version.
      shortvalue = 1
      Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 2, 2)

      'Write the values.
      shortvalue = .deviceid
      Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 4, 2)
      longvalue = .absolutetimestamp
      Buffer.BlockCopy(BitConverter.GetBytes(longvalue), 0, .samplebuffer, 6, 8)
      intvalue = .size
      Buffer.BlockCopy(BitConverter.GetBytes(intvalue), 0, .samplebuffer, 14, 4)
      longvalue = .relativetimestamp
      Buffer.BlockCopy(BitConverter.GetBytes(longvalue), 0, .samplebuffer, 18, 8)

    End With

  End Sub

End Class

''' <summary>
''' Buffers the stream and cuts images out between boundary markers. Part headers are only
''' skipped, never read.
''' </summary>
Public Class cAxisMJPEGParser2
  Inherits cMJPEGParser

  'Constants.
  Private Const BOUNDARY As String = vbLf & "--myboundary"
  'Buffer holds a maximum of 1MB.
  Private Const MAXSIZE As Integer = 1024000
  ''' <summary>
  ''' The buffer grows in 51200-byte steps up to 1024000 bytes.
  ''' </summary>
  Private Const ALLOCSIZE As Integer = 51200

  'Variables.
  Private boundarybytes() As Byte = New Byte(BOUNDARY.Length - 1) {}
  ''' <summary>
  ''' linebytes1 holds LF LF and linebytes2 holds CR LF CR LF. Either may end a part header.
  ''' </summary>
  Private linebytes1() As Byte = New Byte(1) {}
  Private linebytes2() As Byte = New Byte(3) {}

  'Local work variables.
  Private readbuffer() As Byte = New Byte() {}
  Private readsize As Integer
  Private readoffset As Integer
  Private newsample As cSample

  Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer, ByVal virtualport As Integer, ByVal timer As cTimer)

    MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, virtualport, timer, False, False)

    'Prepare the boundary byte array.
    Dim i As Integer
    For i = 0 To BOUNDARY.Length - 1
      boundarybytes(i) = CByte(Asc(BOUNDARY.Chars(i)))
    Next i

    'Prepare the lf lf byte array.
    linebytes1(0) = CByte(Asc(vbLf))
    linebytes1(1) = CByte(Asc(vbLf))

    'Prepare the crlf crlf byte array.
    linebytes2(0) = CByte(Asc(vbCr))
    linebytes2(1) = CByte(Asc(vbLf))
    linebytes2(2) = CByte(Asc(vbCr))
    linebytes2(3) = CByte(Asc(vbLf))

  End Sub

  ''' <summary>
  ''' Always the default stream, with no port or query parameters.
  ''' </summary>
  Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

    'NOTE: custom video parameters are ignored.
    page1 = "/mjpg/video.mjpg"

  End Sub

  ''' <summary>
  ''' If a chunk would push the buffer past MAXSIZE, it is refused whole and none of it is copied.
  ''' </summary>
  Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    'NOTE: the idea here is to harvest samples and ignore the header.

    If startflag Then startflag = False : readoffset = 0 : FastZeroMemory(readbuffer, 0, readsize)
    If readoffset + datasize > MAXSIZE Then
      parseerror = True
      Exit Sub
    End If

    'Check for the end of the buffer.
    If readsize - readoffset < datasize Then

      'Increase the buffer.
      readsize += ALLOCSIZE
      ReDim Preserve readbuffer(readsize - 1)

    End If

    'Always add new data.
    Buffer.BlockCopy(data, 0, readbuffer, readoffset, datasize)
    readoffset += datasize

    'Check for samples.
    parsereadbuffer()

  End Sub

  ''' <summary>
  ''' Each boundary closes one part. The image is the bytes between the end of that part's header
  ''' and the line breaks before the boundary. Data after the last boundary moves to the front.
  ''' For example, with 9000 buffered bytes, a boundary at 8000 and 2 line-break bytes, 9000 -
  ''' (8000 + 2 + 13) = 985 bytes are kept.
  ''' </summary>
  Private Sub parsereadbuffer()

    'Parse the read buffer for samples if any exist. Move the remaining data to start of buffer.

    Dim lastsampleend As Integer = -1
    Dim firstboundaryposition As Integer = FastByteIndexOf(readbuffer, 0, boundarybytes, 0)
    Dim linecount As Integer

    'Isolate each boundary.
    Do While firstboundaryposition > -1

      ' A boundary closer than 5 bytes to the start has no part before it to harvest.
      If firstboundaryposition >= 5 Then

        linecount = 0

        'Drop back over the line separators before the boundary. ASCII 10 and 13.
        Dim b As Byte
        Dim i As Integer
        ' Steps back over up to 4 CR/LF bytes so they stay out of the image. linecount records
        ' how many to skip again.
        For i = 0 To 3

          'Get the next character.
          b = readbuffer(firstboundaryposition - 1)

          'Check for a terminator character.
          If b <> 13 And b <> 10 Then Exit For

          'Backup by one character.
          firstboundaryposition -= 1

          'Get the size.
          linecount += 1
        Next i

        'If lastsampleend has never been set then a block of sample data was not parsed.
        If lastsampleend = -1 Then lastsampleend = 0

        'Find the end of the header after the last sample end.
        Dim headerbreakposition As Integer
        Dim cr_lf As Integer = FastByteIndexOf(readbuffer, lastsampleend, linebytes1, 500)
        Dim cr_lf_cr_lf As Integer = FastByteIndexOf(readbuffer, lastsampleend, linebytes2, 500)
        Dim breaksize As Integer
        If cr_lf = -1 Then
          headerbreakposition = cr_lf_cr_lf
          breaksize = 4
        ElseIf cr_lf_cr_lf = -1 Then
          headerbreakposition = cr_lf
          breaksize = 2
        Else
          'Use the header break that appears first.
          If cr_lf <= cr_lf_cr_lf Then
            headerbreakposition = cr_lf
            breaksize = 2
          Else
            headerbreakposition = cr_lf_cr_lf
            breaksize = 4
          End If
        End If

        ' Only parts with at least one payload byte after the header are fired.
        If headerbreakposition > -1 And headerbreakposition + breaksize < firstboundaryposition Then

          'Create and fire a sample if found.
          createsample(headerbreakposition + breaksize, firstboundaryposition)
          firesample(deviceid, newsample)

        End If

      End If

      'Save the ending part of the sample.
      lastsampleend = firstboundaryposition

      'Find the next boundary.
      firstboundaryposition = FastByteIndexOf(readbuffer, firstboundaryposition + linecount + 1, boundarybytes, 0)

    Loop

    'The readbuffer now contains only incomplete data. Skip this code if cleanup was never needed.
    If lastsampleend > -1 Then

      'Change read offset to the number of bytes to copy.
      readoffset -= lastsampleend + linecount + BOUNDARY.Length

      'Move the incomplete data to the beginning of the buffer.
      'The next read operation will append data after this portion at offset.
      Buffer.BlockCopy(readbuffer, lastsampleend + linecount + BOUNDARY.Length, readbuffer, 0, readoffset)

      'Clear the end of the buffer.
      FastZeroMemory(readbuffer, readoffset, readsize - readoffset)

    End If

  End Sub

  ''' <summary>
  ''' Copies the bytes from firstindex up to, but not including, lastindex after a 28-byte header
  ''' laid out as in cAxisMJPEGParser.
  ''' </summary>
  Private Sub createsample(ByVal firstindex As Integer, ByVal lastindex As Integer)

    newsample = New cSample

    'All fields must be populated.
    newsample.deviceid = deviceid
    newsample.absolutetimestamp = timer.GetAbsoluteTimeStamp()
    newsample.relativetimestamp = timer.GetRelativeTimeStamp()
    ' Bytes 100 to 5100 give 5000 payload bytes and a size of 5028.
    newsample.size = lastindex - firstindex + 28
    newsample.mediatype = 0
    newsample.mediasubtype = 1
    newsample.specialdatasize = newsample.size
    newsample.specialvideokeyframe = True
    ReDim newsample.samplebuffer(newsample.size - 1)

    'Copy the sample data. Native data follows immediately after the ptsheader.
    Buffer.BlockCopy(readbuffer, firstindex, newsample.samplebuffer, 28, lastindex - firstindex)

    'Create the PTS sample buffer.
    Dim intvalue As Integer
    Dim longvalue As Long
    Dim shortvalue As Short
    With newsample

      'Write the start code.
      .samplebuffer(0) = 204
      .samplebuffer(1) = 204

      'Write the version.
      shortvalue = 1
      Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 2, 2)

      'Write the values.
      shortvalue = .deviceid
      Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 4, 2)
      longvalue = .absolutetimestamp
      Buffer.BlockCopy(BitConverter.GetBytes(longvalue), 0, .samplebuffer, 6, 8)
      intvalue = .size
      Buffer.BlockCopy(BitConverter.GetBytes(intvalue), 0, .samplebuffer, 14, 4)
      longvalue = .relativetimestamp
      Buffer.BlockCopy(BitConverter.GetBytes(longvalue), 0, .samplebuffer, 18, 8)

    End With

  End Sub

End Class
