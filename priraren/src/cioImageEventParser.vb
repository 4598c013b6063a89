' Turns the text returned by the device's notification command into native events for one channel.
' parsenotificationsdata walks notificationscache and cuts out each complete block between the
' start and end markers. It reads the block's notification name and channel with
' extractnotificationparam and fires an event when the channel equals deviceport and the name is
' recognised. Processed blocks are removed from the cache, while an incomplete trailing block is
' left for a later call.
Imports atscommon
Imports atscomm

Public Class cioImageEventParser
    Inherits cEventParser

    Private Const CMDNOTIFICATIONS As String = "/execute.cgi?opname=get_notifications"
    Private Const NOSTART As String = "notification start:"
    Private Const NOEND As String = "notification end:"

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)
        ' The notifications command becomes the page the base class opens on attach.
        MyBase.page1 = CMDNOTIFICATIONS
    End Sub

    ''' <summary>
    ''' Each pass takes the first start marker and the first end marker after it; if either is
    ''' missing, the loop stops and the remaining text stays cached. Everything up to the end
    ''' marker, including text before the start marker, is then removed.
    ''' </summary>
    Protected Overrides Sub parsenotificationsdata()

        Dim notification As String
        Dim channel As String
        Dim channelid As Integer
        Dim notificationname As String
        Dim sourceid As DeviceSource
        Dim cursorstart As Integer
        Dim cursorend As Integer

        While True

            'get the start of the notification
            cursorstart = Me.notificationscache.IndexOf(NOSTART, 0)
            If cursorstart = -1 Then Exit While

            'get the end of the notification
            cursorend = Me.notificationscache.IndexOf(NOEND, cursorstart)
            If cursorend = -1 Then Exit While

            'extract the notification
            notification = Me.notificationscache.Substring(cursorstart, cursorend + NOEND.Length - cursorstart)

            'get params
            notificationname = Me.extractnotificationparam(notification, "notification")
            channel = Me.extractnotificationparam(notification, "channel")

            'check channel
            If cCommon.ParseValue(channel, channelid) Then
                ' Only notifications for this device's port are mapped; a non-numeric or different
                ' channel is skipped, but its block is still removed.
                If Me.deviceport = channelid Then

                    'parse specific notifications
                    Select Case notificationname
                        Case "intrusion_detection"
                            sourceid = DeviceSource.intrusion
                        Case "tripwire_detection"
                            sourceid = DeviceSource.tripwire
                        Case "fence_detection"
                            sourceid = DeviceSource.fence
                        Case "unattended_object_detection"
                            sourceid = DeviceSource.unattended
                        Case "removed_object_detection"
                            sourceid = DeviceSource.removedobject
                        Case "stopped_vehicle_detection"
                            sourceid = DeviceSource.stoppedvehicle
                        Case "loitering_detection"
                            sourceid = DeviceSource.loitering
                        Case "camera_shift_detection"
                            sourceid = DeviceSource.camerashift
                        Case "loss_video_signal"
                            sourceid = DeviceSource.camerafailure
                        Case "tracking_started"
                            sourceid = DeviceSource.tracking
                        Case "bad_video_signal", "low_video_signal"
                            sourceid = DeviceSource.badlight
                        Case Else
                            ' Unknown names leave the enum at its zero default, which the check
                            ' below ignores.
                            sourceid = Nothing
                    End Select

                    If sourceid > 0 Then firenotifynative(Me.deviceid, sourceid, 1)

                End If
            End If

            'remove the notification
            Me.notificationscache = Me.notificationscache.Substring(cursorend + NOEND.Length)

        End While

    End Sub

    ''' <summary>
    ''' Finds the first "name: " in the block and returns the text up to the next space, LF or CR;
    ''' for "channel: 2" followed by a newline it returns "2". The result is empty when the name is
    ''' absent or the value runs to the end with no separator.
    ''' </summary>
    Private Function extractnotificationparam(ByVal notification As String, ByVal name As String) As String

        'init result values
        Dim sep() As Char = {" "c, vbLf, vbCr}  'array of separators
        Dim match As String = name + ": "

        Dim cursor As Integer = notification.IndexOf(match)
        Dim endcursor As Integer

        If cursor = -1 Then Return String.Empty

        'locate start index
        cursor += match.Length

        'locate end index
        endcursor = notification.IndexOfAny(sep, cursor)

        If endcursor = -1 Then
            'no end tag, can't extract value
            Return String.Empty
        Else
            'retrieve the value
            Return notification.Substring(cursor, endcursor - cursor)
        End If

    End Function

End Class
