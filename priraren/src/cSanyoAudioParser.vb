' Streams camera audio over HTTP in two phases. The first request only yields a NOBSESS cookie
' from the response headers, and the first data callback then reconnects with that cookie. From
' then on audiodatacallback runs a byte-level state machine that copes with any chunk boundary. It
' fills a 46-byte master header once and picks Pcma or Pcmu from byte 15. It then alternates
' between a 20-byte packet header and a payload whose length comes from bytes 18 and 19, handing
' each filled sample to firesample. readoffset is shared by all stages and reset at each
' transition, and startflag resets everything.
Imports atscommon
Imports atstiming

Partial Public Class cSanyoAudioParser
    Inherits cAudioParser


    '/****************************************************************************
    '*
    '*       definitions
    '*
    '****************************************************************************

    Private Const MASTERHEADERSIZE As Integer = 46
    ''' <summary>
    ''' Each audio packet starts with this header; bytes 18 and 19 hold the payload length, high
    ''' byte first.
    ''' </summary>
    Private Const PACKETHEADERSIZE As Integer = 20


    '/****************************************************************************
    '*
    '*       member variables
    '*
    '****************************************************************************

    '/* parameters */
    Private nobsessvalue As String


    '/* reading */
    Private header(MASTERHEADERSIZE - 1) As Byte
    ''' <summary>
    ''' Codec byte from offset 15 of the master header: 6 selects Pcma, 8 selects Pcmu, and any
    ''' other value leaves audiosubtype at 0, after which every later chunk is dropped until
    ''' startflag restarts parsing.
    ''' </summary>
    Private headeraudiocodec As Short
    ''' <summary>
    ''' Bytes already gathered for the current stage, whether master header, packet header or
    ''' payload; each stage resets it to 0 on completion, which is what lets the stages share it.
    ''' </summary>
    Private readoffset As Integer

    Private readheader As Boolean
    Private audiosample As cSample
    Private audiosubtype As AudioSubTypeEnum

    Private packetheader(PACKETHEADERSIZE - 1) As Byte
    Private packetreadheader As Boolean
    ''' <summary>
    ''' Set by the first packet header of a connection. Every later packet must report the same
    ''' size or parseerror is set.
    ''' </summary>
    Private packetdatasize As Integer


    '/****************************************************************************
    '*
    '*       constructor
    '*
    '****************************************************************************

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As cTimer)
        '/* set internal parameters */
        MyBase.New(address, username, password, timeout, usessl, deviceid, timer, True)


        '/* set pages */
        page1 = "/index.html"
        page2 = "/cgi-bin/get_audio.cgi"


        '/* set reading parameters */
        readheader = True

        ' Both flags start true, so the first stream bytes are taken as the master header and the
        ' next ones as a packet header.
        packetreadheader = True
    End Sub


    '/****************************************************************************
    '*
    '*       overridden methods
    '*
    '****************************************************************************

    Protected Overrides Sub onresponseheaders(ByVal response As System.Net.HttpWebResponse)
        '/* process headers only on initialization */
        If pagestatus > 0 Then Return


        '/* get cookie */
        nobsessvalue = String.Empty


        Dim setcookie As String
        Dim semiindex As Integer

        ' If reading Set-Cookie throws or the header is absent, nobsessvalue stays empty and
        ' audiodatacallback will not reconnect.
        Try
            setcookie = response.Headers("Set-Cookie")

        Catch ex As Exception
            Return
        End Try

        If setcookie Is Nothing Then Return
        setcookie = setcookie.Trim

        ' Only a header beginning with NOBSESS= is used; for "NOBSESS=abc123; path=/" the
        ' semicolon is at 14, so Substring(8, 6) yields abc123, while a missing semicolon or empty
        ' value stores nothing.
        If setcookie.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
            '/* extract from value */
            semiindex = setcookie.IndexOf(";"c)
            If semiindex = -1 Then Return


            '/* extract cookie value */
            setcookie = setcookie.Substring(8, semiindex - 8)
            setcookie = setcookie.Trim
            If setcookie = String.Empty Then Return

            nobsessvalue = setcookie
        End If
    End Sub


    Protected Overrides Sub audiodatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim index As Integer
        Dim bytestoprocess As Integer
        Dim datarate As Integer


        ' While pagestatus is 0 the bytes belong to the cookie page and are discarded; without a
        ' captured cookie pagestatus stays 0 and no audio is ever read.
        If pagestatus = 0 Then
            '/* init */
            Dim customheaders As New Net.WebHeaderCollection

            If nobsessvalue <> String.Empty Then
                customheaders.Add(Net.HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";")
                ' pagestatus is raised before reconnecting so onresponseheaders and later
                ' callbacks take the read path.
                pagestatus = 1
                internalreconnect(customheaders)
            End If
        Else
            '/* read */
            If startflag Then
                ' A new connection restarts at the master header and clears packetdatasize so the
                ' first packet header can set it again.
                startflag = False
                readheader = True
                packetreadheader = True

                '/* initialize reading variables */
                readoffset = 0
                packetdatasize = 0
            End If


            ' Each pass copies at most what is left of the chunk into the current stage, so a
            ' header or payload split across callbacks resumes where it stopped; the loop ends
            ' when index reaches datasize.
            Do
                If readheader Then
                    '/* calculate bytestoprocess */
                    bytestoprocess = MASTERHEADERSIZE - readoffset
                    If datasize - index < bytestoprocess Then bytestoprocess = datasize - index


                    '/* process header */
                    Buffer.BlockCopy(data, index, header, readoffset, bytestoprocess)


                    '/* increase index and offset */
                    index = index + bytestoprocess
                    readoffset = readoffset + bytestoprocess
                    If readoffset = MASTERHEADERSIZE Then
                        '/* process header */
                        headeraudiocodec = header(15)


                        '/* determine audio subtype */
                        audiosubtype = 0
                        Select Case headeraudiocodec
                            Case 6
                                audiosubtype = AudioSubTypeEnum.Pcma
                            Case 8
                                audiosubtype = AudioSubTypeEnum.Pcmu
                        End Select


                        '/* reset reading variables */
                        readoffset = 0
                        readheader = False
                    End If
                Else
                    '/* check audiosubtype */
                    If audiosubtype = 0 Then Return


                    If packetreadheader Then
                        '/* calculate bytestoprocess */
                        bytestoprocess = PACKETHEADERSIZE - readoffset
                        If datasize - index < bytestoprocess Then bytestoprocess = datasize - index


                        '/* process header */
                        Buffer.BlockCopy(data, index, packetheader, readoffset, bytestoprocess)


                        '/* increase index and offset */
                        index = index + bytestoprocess
                        readoffset = readoffset + bytestoprocess
                        If readoffset = PACKETHEADERSIZE Then
                            '/* process header */
                            datarate = 256 * packetheader(18) + packetheader(19)


                            '/* determine packetdatasize */
                            Select Case audiosubtype
                                ' Both codecs take the payload size from the first packet header,
                                ' e.g. bytes 0x01 and 0x40 give 256*1+64 = 320; a later header
                                ' reporting anything else sets parseerror and stops.
                                Case AudioSubTypeEnum.Pcma, AudioSubTypeEnum.Pcmu
                                    '/* verify samplesize */
                                    If packetdatasize = 0 Then
                                        packetdatasize = datarate
                                    Else
                                        If packetdatasize <> datarate Then
                                            parseerror = True
                                            Return
                                        End If
                                    End If

                            End Select


                            ' A fresh sample is prepared for each packet before any payload byte
                            ' is copied into it.
                            createsample(packetdatasize)


                            '/* reset reading variables */
                            readoffset = 0
                            packetreadheader = False
                        End If
                    Else
                        '/* calculate bytestoprocess */
                        bytestoprocess = packetdatasize - readoffset
                        ' Payload bytes land after the first 28 bytes of samplebuffer, shifted by
                        ' what earlier chunks already copied.
                        If datasize - index < bytestoprocess Then bytestoprocess = datasize - index


                        '/* process sample */
                        Buffer.BlockCopy(data, index, audiosample.samplebuffer, 28 + readoffset, bytestoprocess)


                        '/* increase index and offset */
                        index = index + bytestoprocess
                        readoffset = readoffset + bytestoprocess
                        ' A complete payload is handed on and the next bytes are read as a packet
                        ' header; the master header is not read again on this connection.
                        If readoffset = packetdatasize Then
                            firesample(deviceid, audiosample)

                            '/* re-initialize */
                            readoffset = 0
                            packetreadheader = True
                        End If
                    End If
                End If
            Loop While index <> datasize
        End If
    End Sub

End Class
