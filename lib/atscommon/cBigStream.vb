Imports System.IO

''' <summary>
''' The media store: one large file (mediastore.dat) in a folder, read and written at positions
''' that the caller keeps. The file grows in whole blocks; before it grows, FreeSpace asks how many
''' bytes it may still take (a negative answer refuses the growth).
''' </summary>
Public Class cBigStream
    Private Const FILENAME As String = "mediastore.dat"

    Private folder As String
    Private blocksize As Integer
    Private stream As FileStream
    Private ReadOnly lockobject As New Object

    Public Event FreeSpace(ByRef committed As Long)

    Public Sub New(ByVal folder As String, ByVal blocksize As Integer)
        Me.folder = folder
        Me.blocksize = Math.Max(1, blocksize)
    End Sub

    Private ReadOnly Property filepath As String
        Get
            Return Path.Combine(folder, FILENAME)
        End Get
    End Property

    Public Sub Init()
        SyncLock lockobject
            If stream Is Nothing Then stream = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
        End SyncLock
    End Sub

    Public ReadOnly Property Length As Long
        Get
            SyncLock lockobject
                If stream Is Nothing Then Return 0
                Return stream.Length
            End SyncLock
        End Get
    End Property

    Public Sub SetLength(ByVal value As Long)
        SyncLock lockobject
            If stream IsNot Nothing Then stream.SetLength(value)
        End SyncLock
    End Sub

    ''' <summary>Reads up to count bytes at position into buffer at offset; advances position by what was read.</summary>
    Public Function Read(ByVal buffer As Byte(), ByVal count As Integer, ByRef position As Long, ByVal offset As Integer) As Integer
        SyncLock lockobject
            If stream Is Nothing OrElse position < 0 Then Return -1
            Try
                stream.Position = position
                Dim total As Integer = 0
                Do While total < count
                    Dim n As Integer = stream.Read(buffer, offset + total, count - total)
                    If n <= 0 Then Exit Do
                    total += n
                Loop
                position += total
                Return total
            Catch ex As IOException
                Return -1
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes count bytes at position. With append, reserve zero bytes follow and position moves
    ''' past both; otherwise the bytes overwrite in place and position stays. Returns the bytes
    ''' written, or -1.
    ''' </summary>
    Public Function Write(ByVal buffer As Byte(), ByVal count As Integer, ByRef position As Long, ByVal reserve As Integer, ByVal append As Boolean) As Integer
        SyncLock lockobject
            If stream Is Nothing OrElse position < 0 Then Return -1
            If Not append Then reserve = 0
            Try
                Dim finish As Long = position + count + reserve
                If finish > stream.Length Then
                    Dim newlength As Long = ((finish + blocksize - 1) \ blocksize) * blocksize
                    Dim committed As Long = Long.MaxValue
                    RaiseEvent FreeSpace(committed)
                    If committed < finish - stream.Length Then Return -1
                    stream.SetLength(Math.Max(finish, Math.Min(newlength, stream.Length + committed)))
                End If
                stream.Position = position
                stream.Write(buffer, 0, count)
                If reserve > 0 Then stream.Write(New Byte(reserve - 1) {}, 0, reserve)
                stream.Flush()
                If append Then position += count + reserve
                Return count
            Catch ex As IOException
                Return -1
            End Try
        End SyncLock
    End Function

    Public Sub Close()
        SyncLock lockobject
            If stream IsNot Nothing Then
                stream.Close()
                stream = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>Deletes the backing file (after Close).</summary>
    Public Sub Remove()
        Close()
        Try
            File.Delete(filepath)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub
End Class
