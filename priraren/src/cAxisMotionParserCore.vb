' Turns an Axis motion-data HTTP stream into metadata records. SetMotionParameters builds the
' request path in page1 from a window, a sensitivity, a history and an object size.
' motiondatacallback appends each ASCII chunk to motionstreamcache and cuts the cache at
' "--axismdb" markers. In each segment it looks for a "group=X" line, takes level and threshold
' from it, and reports every record found in that chunk through one metadatacallback call. Text
' after the last marker stays cached for the next chunk.
Imports atscomm
Imports atscomm.mStrings
Imports atscomm.cConvert
Imports atscommon.cCommon

Public Class cAxisMotionParserCore
    Inherits cMotionParserCore

    ''' <summary>
    ''' Size cap for the carried-over text; a cache already longer than this is thrown away before
    ''' the next chunk is appended.
    ''' </summary>
    Private Const MAXLIMIT As Integer = 204800      ' 200 Kb

    Private Const CMDGETMOTIONDATA As String = "/axis-cgi/motion/motiondata.cgi"

#Region "Local constants"
    Private Const LINER As String = ControlChars.Lf
    Private Const BOUNDARY As String = "--axismdb"
#End Region

#Region "State machine variables"
    ''' <summary>
    ''' Holds the incomplete tail after the last boundary between callbacks; it is cleared when
    ''' startflag is set or when it grows past MAXLIMIT.
    ''' </summary>
    Private motionstreamcache As String = String.Empty
#End Region

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, _
            ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)

    End Sub

    Public Sub SetMotionParameters(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal sensitivity As Integer, ByVal history As Integer, ByVal objectsize As Integer)
        ' ImageSource is zero-based, so device port 1 requests ImageSource=0; all values are put
        ' into the query unescaped.
        Me.page1 = CMDGETMOTIONDATA + "?Name=Temp&ImageSource=" + cConvert.ToString(Me.deviceport - 1) _
            + "&WindowType=include&Left=" + cConvert.ToString(left) _
            + "&Top=" + cConvert.ToString(top) _
            + "&Right=" + cConvert.ToString(right) _
            + "&Bottom=" + cConvert.ToString(bottom) _
            + "&Sensitivity=" + cConvert.ToString(sensitivity) _
            + "&History=" + cConvert.ToString(history) _
            + "&ObjectSize=" + cConvert.ToString(objectsize)
    End Sub

    Protected Overrides Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        Dim partstr As String
        Dim groupstr As String, levelstr As String, thresholdstr As String
        Dim ind1 As Integer, ind2 As Integer
        Dim pos1 As Integer, pos2 As Integer
        Dim atsmdid As String
        Dim tstr As String, parts() As String
        Dim motionlevel As Short
        Dim resultatsmds As List(Of String)

        resultatsmds = New List(Of String)(4)

        partstr = Text.Encoding.ASCII.GetString(data, 0, datasize)

        ' The first chunk of a new stream drops any leftover text from the earlier connection.
        If startflag Then
            startflag = False
            motionstreamcache = String.Empty
        End If

        ' The check runs before the append, so the cache can exceed MAXLIMIT by up to one chunk.
        If motionstreamcache.Length > MAXLIMIT Then
            motionstreamcache = String.Empty
        End If

        motionstreamcache = motionstreamcache + partstr

        ' Text before the first marker counts as a segment too, because ind1 starts at 0.
        ind1 = 0
        ind2 = motionstreamcache.IndexOf(BOUNDARY, ind1)
        Do While ind2 >= 0
            partstr = motionstreamcache.Substring(ind1, ind2 - ind1)
            If partstr.Length <> 0 Then
                tstr = "group=X"
                pos1 = partstr.IndexOf(tstr)
                If pos1 >= 0 Then
                    pos2 = partstr.IndexOf(LINER, pos1)
                    If pos2 >= 0 Then
                        groupstr = partstr.Substring(pos1, pos2 - pos1)
                        ' With a limit of 4, "group=X;level=35;threshold=20;x" gives "group=X",
                        ' "level=35", "threshold=20" and "x"; a line without a fourth field has
                        ' UBound 2 and is skipped.
                        parts = Split(groupstr, ";", 4)
                        If UBound(parts) >= 3 Then
                            pos1 = parts(1).IndexOf("="c)
                            pos2 = parts(2).IndexOf("="c)
                            If pos1 >= 0 And pos2 >= 0 Then
                                If parts(1).Substring(0, pos1) = "level" AndAlso parts(2).Substring(0, pos2) = "threshold" Then
                                    levelstr = parts(1).Substring(pos1 + 1)
                                    thresholdstr = parts(2).Substring(pos2 + 1)
                                    ' Both strings must be accepted by ParseValue; motionlevel is
                                    ' only a scratch target, and the original strings, not parsed
                                    ' numbers, go into the record.
                                    If ParseValue(levelstr, motionlevel) Then
                                        If ParseValue(thresholdstr, motionlevel) Then
                                            atsmdid = AJoin(0, metadatamaincode, cConvert.ToString(metadataidproperty), levelstr, thresholdstr)
                                            resultatsmds.Add(atsmdid)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ind1 = ind2 + BOUNDARY.Length
            ind2 = motionstreamcache.IndexOf(BOUNDARY, ind1)
        Loop

        ' The unterminated remainder is kept for the next call; when no marker was found, ind1 is
        ' still 0 and the whole cache is kept.
        motionstreamcache = motionstreamcache.Substring(ind1)

        ' A chunk that completes no valid segment produces no callback.
        If resultatsmds.Count > 0 Then
            tstr = AJoin(1, resultatsmds.ToArray)
            metadatacallback(metadatacontextproperty, Me.deviceid, tstr)
        End If

    End Sub
End Class
