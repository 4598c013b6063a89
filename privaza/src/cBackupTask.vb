' Describes one scheduled backup of a device's recordings and splits its download window into
' chunks that end on half-hour boundaries. The constructor sets the first chunk in firststamp and
' laststamp, and each Shift call advances them to the next chunk until the whole duration is
' covered. GetFolder and GetFile name the output for the chunk currently set. The callback
' delegate reports progress, either synchronously or through BeginInvoke.
Imports atscommon
Imports atscomm
Imports atsnet
Public Class cBackupTask
  Public Const BACKUPMINUTES As Integer = 30
  Public Const BACKUPINTERVAL As Integer = BACKUPMINUTES * 60

  Public baseserverid As Short
  Public basetaskid As Integer
  Public basetargetpath As String
  Public basetaskpassword As String
  Public basedeviceid As Short
  Public basestorage As Integer
  Public basedownloadstart As DateTime
  Public basedownloadduration As Integer
  Public baseframerate As Integer
  Public basedaylimit As Integer

  Public firststamp As Long
  Public laststamp As Long
  Public encryptkey As Byte()

  Public taskcallback As BackupTaskCallback

  Public progressstartdate As DateTime
  Public progresslastduration As Integer
  Public progresstotalduration As Integer

  Sub New(ByVal serverid As Short, ByVal taskid As Integer, ByVal targetpath As String, ByVal taskpassword As String, ByVal deviceid As Short, ByVal storage As Integer, ByVal downloadstart As DateTime, ByVal downloadduration As Integer, ByVal framerate As Integer, ByVal daylimit As Integer)
    baseserverid = serverid
    basetaskid = taskid
    basetargetpath = targetpath
    basetaskpassword = taskpassword
    basedeviceid = deviceid
    basestorage = storage
    basedownloadstart = downloadstart
    basedownloadduration = downloadduration
    baseframerate = framerate
    basedaylimit = daylimit

    If basetargetpath.EndsWith(IO.Path.DirectorySeparatorChar) = False Then
      ' GetFolder appends to this path directly, so it must end with a separator.
      basetargetpath += IO.Path.DirectorySeparatorChar
    End If


    Dim subinterval As Integer
    ' The first chunk ends at the next half or full hour. A start of 10:20:15 gives 1215 s, so the
    ' chunk is 585 s, ending at 10:30:00. A start of 10:45:00 gives 2700 s, so the chunk is 900 s,
    ' ending at 11:00:00. A shorter download duration caps the chunk.
    Dim splitseconds As Integer = downloadstart.Minute * 60 + downloadstart.Second
    If splitseconds < BACKUPINTERVAL Then
      subinterval = BACKUPINTERVAL - splitseconds
    Else
      subinterval = 3600 - splitseconds
    End If

    If subinterval > downloadduration Then
      subinterval = downloadduration
    End If

    firststamp = downloadstart.ToUniversalTime().ToFileTimeUtc()
    laststamp = downloadstart.AddSeconds(subinterval).ToUniversalTime().ToFileTimeUtc()
    progressstartdate = downloadstart
    progresslastduration = subinterval
    progresstotalduration = 0

    ' An empty decrypted password leaves the key empty. Otherwise the key is a double hash of a
    ' fixed prefix joined to the password.
    Dim decryptedkey As String = cCrypt.DecryptString(taskpassword)
    If decryptedkey = "" Then
      encryptkey = New Byte() {}
    Else
      encryptkey = cHash.DoubleHashString("BACKUP_KEY_SALT_PLACEHOLDER" & decryptedkey)
    End If

  End Sub

  Public Sub InvokeCallback()
    If taskcallback IsNot Nothing Then
      taskcallback(Me)
    End If
  End Sub

  Public Sub InvokeCallbackAsync()
    If taskcallback IsNot Nothing Then
      ' The delegate is passed as state so the completion routine can call EndInvoke on it and
      ' finish the asynchronous call.
      taskcallback.BeginInvoke(Me, AddressOf taskasynccallback, taskcallback)
    End If
  End Sub

  Private Sub taskasynccallback(ByVal ar As IAsyncResult)
    Dim command As BackupTaskCallback = CType(ar.AsyncState, BackupTaskCallback)
    command.EndInvoke(ar)
  End Sub

  ''' <summary>
  ''' Returns False once the chunks handed out cover the whole duration. Otherwise the next chunk
  ''' starts where the last one ended and lasts up to 30 minutes. With start 10:20:15 and duration
  ''' 3600, the chunks are 585, 1800 and 1215 s, and the third Shift returns False.
  ''' </summary>
  Public Function Shift() As Boolean
    progresstotalduration += progresslastduration
    If progresstotalduration >= basedownloadduration Then
      Return False
    End If

    Dim subinterval As Integer
    subinterval = basedownloadduration - progresstotalduration
    If subinterval > BACKUPINTERVAL Then
      subinterval = BACKUPINTERVAL
    End If

    progressstartdate = progressstartdate.AddSeconds(progresslastduration)
    progresslastduration = subinterval
    firststamp = progressstartdate.ToUniversalTime().ToFileTimeUtc()
    laststamp = progressstartdate.AddSeconds(subinterval).ToUniversalTime().ToFileTimeUtc()
    Return True

  End Function

  Public Function GetFolder() As String
    Return basetargetpath & "S" & cConvert.ToString(baseserverid) & IO.Path.DirectorySeparatorChar & cConvert.ToString(basedeviceid) & IO.Path.DirectorySeparatorChar & Format(progressstartdate, "yyyy_MM_dd") & IO.Path.DirectorySeparatorChar
  End Function

  Public Function GetFile() As String
    ' Rounds the chunk start down to the half hour, so a first chunk at 10:20:15 is named 10_00. A
    ' nonzero storage adds the _EXT suffix.
    Dim starttime As New DateTime(progressstartdate.Year, progressstartdate.Month, progressstartdate.Day, progressstartdate.Hour, CInt(Int(progressstartdate.Minute / 30) * 30), 0, progressstartdate.Kind)
    Return Format(starttime, "HH_mm") & IIf(basestorage = 0, "", "_EXT") & ".ats"
  End Function

End Class

Public Delegate Sub BackupTaskCallback(ByVal task As cBackupTask)
