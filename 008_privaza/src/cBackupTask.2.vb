Imports atsnet

''' <summary>
''' Callback that receives the backup task it reports on.
''' </summary>
Public Delegate Sub BackupTaskCallback(ByVal task As cBackupTask)
