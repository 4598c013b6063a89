Option Strict On
Option Explicit On

Imports atscommon
Imports atscommon.cCommon
Imports atstiming
Imports System.Net

Partial Public Class cAxisAudioParser
  Inherits cAudioParser

  'Constants.
  Private Const AUDIOPAGE As String = "/axis-cgi/audio/receive.cgi?httptype=singlepart"
  ''' <summary>
  ''' G.711/G.726 audio leaves as fixed 240-byte samples, however the stream happens to be
  ''' chunked.
  ''' </summary>
  Private Const AUDIOCHUNKSIZE As Integer = 240
  ''' <summary>
  ''' Four header bytes precede each AAC frame: two fixed bytes, then the 16 bits that carry the
  ''' frame size.
  ''' </summary>
  Private Const AUHEADERSIZE As Integer = 4
  ''' <summary>
  ''' Frame sizes outside 1 to 8191 bytes stop parsing.
  ''' </summary>
  Private Const AACBUFFERSIZE As Integer = 8191

  'Variables.
  'Common.
  Private audiosample As cSample
  ''' <summary>
  ''' Zero means no usable type. Both data paths then ignore incoming bytes.
  ''' </summary>
  Private audiosubtype As AudioSubTypeEnum
  Private readoffset As Integer
  'AAC.
  Private savedaudiotype As Byte()
  Private savedaudiotypesize As Integer
  ''' <summary>
  ''' Holds the sizeLength bit count, which getbits16 uses to cut the frame size out of the
  ''' header.
  ''' </summary>
  Private savedaudiosize As Integer 'Only important for aac.
  ''' <summary>
  ''' 0 is reading the 4-byte header, 1 is reading the frame it sizes. This state carries across
  ''' callbacks.
  ''' </summary>
  Private readtype As Integer
  Private auheader As Byte() = New Byte(AUHEADERSIZE - 1) {}
  Private audatasize As Integer

  Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As cTimer)

    MyBase.New(address, username, password, timeout, usessl, deviceid, timer, False)

    page1 = AUDIOPAGE

  End Sub

  Protected Overrides Sub audiodatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    ' Restart at a sample boundary so no partial sample from earlier data is continued.
    If startflag Then
      'Expecting an initial sample.
      startflag = False
      readtype = 0
      readoffset = 0
    End If

    'Check the audio subtype.
    Select Case audiosubtype

      Case AudioSubTypeEnum.m_d_S_PCMAXLAW, AudioSubTypeEnum.m_d_S_PCMULAW, AudioSubTypeEnum.m_d_S_L16PCM
        audiodatacallbackG(data, datasize)

      Case AudioSubTypeEnum.m_d_S_PCMAAC_8000, AudioSubTypeEnum.m_d_S_PCMAAC_12000, AudioSubTypeEnum.m_d_S_PCMAAC_16000, AudioSubTypeEnum.m_d_S_PCMAAC_24000, AudioSubTypeEnum.m_d_S_PCMAAC_32000, AudioSubTypeEnum.m_d_S_PCMAAC_12000_1408, AudioSubTypeEnum.m_d_S_PCMAAC_16000_1408, AudioSubTypeEnum.m_d_S_PCMAAC_24000_1408, AudioSubTypeEnum.m_d_S_PCMAAC_32000_1408, AudioSubTypeEnum.m_d_S_PCMAAC_48000_1408, AudioSubTypeEnum.m_d_S_PCMAAC_64000_1408, AudioSubTypeEnum.m_d_S_PCMAAC_16000_1288, AudioSubTypeEnum.m_d_S_PCMAAC_24000_1288, AudioSubTypeEnum.m_d_S_PCMAAC_32000_1288, AudioSubTypeEnum.m_d_S_PCMAAC_48000_1288, AudioSubTypeEnum.m_d_S_PCMAAC_64000_1288, AudioSubTypeEnum.m_d_S_PCMAAC_128000_1288
        ' These subtypes are only ever set by parseaaccontenttype.
        audiodatacallbackAAC(data, datasize)

    End Select

  End Sub

  ''' <summary>
  ''' The subtype is reset on every response. An unrecognised or unreadable content type leaves it
  ''' at zero, and the stream is then ignored.
  ''' </summary>
  Protected Overrides Sub onresponseheaders(ByVal response As HttpWebResponse)

    'Reset values that will be parsed.
    Dim contenttype As String

    Try
      'Check content type.
      contenttype = response.ContentType
    Catch ex As Exception
      contenttype = String.Empty
    End Try

    'Reset the audio subtype.
    audiosubtype = CType(0, AudioSubTypeEnum)

    If contenttype Is Nothing Then Exit Sub

    'Determine the audio subtype.
    Select Case contenttype

      Case "audio/basic"
        audiosubtype = AudioSubTypeEnum.m_d_S_PCMAXLAW

      Case "audio/32KADPCM", "audio/G726-32"
        audiosubtype = AudioSubTypeEnum.m_d_S_L16PCM

      Case "audio/G723", "audio/G726-24"
        audiosubtype = AudioSubTypeEnum.m_d_S_PCMULAW

      Case Else
        ' Any missing or invalid parameter leaves the subtype at zero.
        If contenttype.StartsWith("audio/mpeg4-generic") Then parseaaccontenttype(contenttype)

    End Select

  End Sub

  ''' <summary>
  ''' Cuts arbitrary chunks into 240-byte samples. A 500-byte chunk with readoffset 0 fires two
  ''' samples and leaves readoffset at 20 for the next call.
  ''' </summary>
  Private Sub audiodatacallbackG(ByVal data() As Byte, ByVal datasize As Integer)

    'Extract the audio samples. G specific.

    'Define work variables.
    Dim copysize, dataoffset As Integer

    Do

      'Determine how much data to copy.
      copysize = AUDIOCHUNKSIZE - readoffset

      'Do not read outside the buffer.
      If (datasize - dataoffset) < copysize Then copysize = datasize - dataoffset

      'Create a sample if it is the first sample packet.
      If readoffset = 0 Then createsample(AUDIOCHUNKSIZE)

      'Add data bytes to the audio sample.
      Buffer.BlockCopy(data, dataoffset, audiosample.samplebuffer, 28 + readoffset, copysize)
      ' readoffset persists between calls, so one sample may be filled from several chunks.
      ' Payload starts after the 28-byte sample header.
      dataoffset += copysize
      readoffset += copysize

      'Audio sample is filled.
      If readoffset = AUDIOCHUNKSIZE Then

        'Fire the audio sample.
        firesample(deviceid, audiosample)

        'Change the state.
        readoffset = 0

      End If

    Loop While dataoffset <> datasize

  End Sub

  ''' <summary>
  ''' Alternates header and frame states. Either one can be split across callbacks.
  ''' </summary>
  Private Sub audiodatacallbackAAC(ByVal data() As Byte, ByVal datasize As Integer)

    'Extract the audio samples. Aac specific.

    'Define work variables.
    Dim copysize, bufferoffset As Integer

    Do

      Select Case readtype

        Case 0
          'Save audioheader.

          'Determine how much data to copy.
          copysize = AUHEADERSIZE - readoffset

          'Do not read outside the buffer.
          If (datasize - bufferoffset) < copysize Then copysize = datasize - bufferoffset

          'Save the header packet data.
          Buffer.BlockCopy(data, bufferoffset, auheader, readoffset, copysize)
          bufferoffset += copysize
          readoffset += copysize

          ' Checked only once all four header bytes have arrived.
          If readoffset = AUHEADERSIZE Then

            'Check the au header.
            If auheader(0) <> 0 Or auheader(1) <> 16 Then
              ' The first two bytes must read 0 and 16, meaning 16 bits of header follow. Any
              ' other value stops parsing.
              parseerror = True
              Exit Sub
            End If

            'Get the audio datasize.
            audatasize = getbits16(auheader, 2, savedaudiosize)

            'Check the audio datasize.
            If audatasize < 1 Or audatasize > AACBUFFERSIZE Then
              ' Rejected before createsample allocates, so a zero or oversized length never
              ' reaches the buffer.
              parseerror = True
              Exit Sub
            End If

            'Change the state.
            readtype = 1
            readoffset = 0

          End If

        Case 1
          'Save the audioframe.

          'Determine how much data to copy.
          copysize = audatasize - readoffset

          'Do not read outside the buffer.
          If (datasize - bufferoffset) < copysize Then copysize = datasize - bufferoffset

          'Create a sample if it is the first audio packet.
          If readoffset = 0 Then createsample(audatasize)

          'Add data bytes to the audio sample.
          Buffer.BlockCopy(data, bufferoffset, audiosample.samplebuffer, readoffset + 28 + savedaudiotypesize + 1, copysize)
          ' Frame bytes land after the 28-byte header plus savedaudiotypesize + 1 bytes. With a
          ' 2-byte type, the first frame byte goes to offset 31.
          bufferoffset += copysize
          readoffset += copysize

          'Audio sample is filled.
          If readoffset = audatasize Then

            'Fire the audio sample.
            firesample(deviceid, audiosample)

            'Change the state.
            readtype = 0
            readoffset = 0

          End If

      End Select

    Loop While bufferoffset <> datasize

  End Sub

  ''' <summary>
  ''' Needs config, sizeLength and bitrate to all be valid, and config and bitrate to be a known
  ''' pair. On failure the subtype stays zero and the saved values are left as they were.
  ''' </summary>
  Private Sub parseaaccontenttype(ByVal contenttype As String)

    'Parse values required to parse the audio stream.

    Dim tokenvalue As String

    'Check for type.
    Dim canonval = extractmimeparameter(contenttype, "config")
    ' Exactly four hex digits, giving two config bytes.
    If canonval.Length <> 4 Then Exit Sub
    If IsHex(canonval) = False Then Exit Sub

    'Check for the size length.
    Dim sizelength As Short
    tokenvalue = extractmimeparameter(contenttype, "sizeLength")
    If ParseValue(tokenvalue, sizelength) = False Then Exit Sub
    ' getbits16 can take at most 16 bits from the two header bytes.
    If sizelength < 1 Or sizelength > 16 Then Exit Sub

    'Check for the bit rate.
    Dim bitrate As Integer
    tokenvalue = extractmimeparameter(contenttype, "bitrate")
    If ParseValue(tokenvalue, bitrate) = False Then Exit Sub

    'Determine the audio parse type.
    'ISO/IEC 14496-3 Subpart 1.

    'Check for the audio setting.
    Select Case canonval
      ' tokenvalue holds the bitrate text here and is compared as a string, so "016000" parses
      ' but matches nothing.
      Case "1588"
        Select Case tokenvalue
          Case "8000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_8000
          Case "12000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_12000
          Case "16000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_16000
          Case "24000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_24000
          Case "32000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_32000
        End Select
      Case "1408"
        Select Case tokenvalue
          Case "12000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_12000_1408
          Case "16000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_16000_1408
          Case "24000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_24000_1408
          Case "32000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_32000_1408
          Case "48000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_48000_1408
          Case "64000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_64000_1408
        End Select
      Case "1288"
        Select Case tokenvalue
          Case "16000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_16000_1288
          Case "24000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_24000_1288
          Case "32000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_32000_1288
          Case "48000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_48000_1288
          Case "64000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_64000_1288
          Case "128000"
            audiosubtype = AudioSubTypeEnum.m_d_S_PCMAAC_128000_1288
        End Select
    End Select

    'Check for required parsing values.
    If audiosubtype = CType(0, AudioSubTypeEnum) Then Exit Sub

    'Save the audio type information.
    ReDim savedaudiotype(1)
    ' Two hex digits per byte: "1408" gives the bytes 0x14 and 0x08.
    savedaudiotype(0) = FromHex(canonval.Substring(0, 2), 0)
    savedaudiotype(1) = FromHex(canonval.Substring(2, 2), 0)
    savedaudiotypesize = 2
    ' Saved only after a subtype is known, so a failed parse never changes the bit count.
    savedaudiosize = CShort(sizelength)

  End Sub

  ''' <summary>
  ''' Returns "" when the parameter is absent. The value runs to the next ';' or the end of the
  ''' string and is not trimmed. The first occurrence of "param=" wins, and matching is
  ''' case-sensitive.
  ''' </summary>
  Private Function extractmimeparameter(ByVal text As String, ByVal param As String) As String

    'Attempt to find the param location.
    Dim startindex As Integer = text.IndexOf(param & "=")
    If startindex = -1 Then Return ""

    'Find the end of the param location.
    Dim nextindex As Integer = text.IndexOf(";"c, startindex)
    If nextindex = -1 Then nextindex = text.Length

    'Extract the param value.
    'NOTE: reuse of startindex variable. Correct.
    startindex += (param.Length + 1)
    Dim tokenvalue As String = text.Substring(startindex, nextindex - startindex)

    'Done.
    Return tokenvalue

  End Function

  ''' <summary>
  ''' Example: bytes 0x01 0x40 with bits 13 give 320 &gt;&gt; 3 = 40. bits must be 1 to 16.
  ''' </summary>
  Private Function getbits16(ByVal bytes() As Byte, ByVal startindex As Integer, ByVal bits As Integer) As Integer

    'Combine two bytes into an integer. Take only the required bits from the high end.

    Dim combo As Integer

    'Get the value.
    combo = CInt(256 * bytes(startindex) + bytes(startindex + 1))

    'Get the required bits from the left.
    combo >>= (16 - bits)

    'Done.
    Return CInt(combo)

  End Function

End Class
