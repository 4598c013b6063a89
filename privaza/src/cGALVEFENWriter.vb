Imports System.IO

Imports atscommon

''' <summary>
''' class for writing samples to type-specific files: imagefiles or mediafiles.
''' </summary>
''' <remarks></remarks>
Public Class cGALVEFENWriter

  ''' <summary>
  ''' Header: bytes 0-2 &amp;HA, byte 3 &amp;HB unencrypted or &amp;HC encrypted, bytes 4-7 the
  ''' sample count written by CloseFile, rest zero.
  ''' </summary>
  Private Const ATSHEADERSIZE As Int32 = 16

  ''' <summary>
  ''' filestream to write media samples to.
  ''' </summary>
  ''' <remarks></remarks>
  Private targetstream As FileStream

  ''' <summary>
  ''' allows file-header rewrite when finished.
  ''' </summary>
  ''' <remarks></remarks>
  Private writecounter As Int32

  ''' <summary>
  ''' if present, attempts to decrypt media samples on write.
  ''' </summary>
  ''' <remarks></remarks>
  Private decryptor As cCrypt

  ''' <summary>
  ''' if present, encrypts media samples on write.
  ''' </summary>
  ''' <remarks></remarks>
  Private encryptor As cCrypt

  ''' <summary>
  ''' initializes writer with the passed decryption- and encryption-key.
  ''' </summary>
  ''' <param name="decryptkey"></param>
  ''' <param name="encryptkey"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal decryptkey As Byte(), ByVal encryptkey As Byte())

    ' An empty key array leaves that direction off, since UBound of an empty array is -1.
    If UBound(decryptkey) > -1 Then
      decryptor = New cCrypt(decryptkey)
    End If

    If UBound(encryptkey) > -1 Then
      encryptor = New cCrypt(encryptkey)
    End If

  End Sub

  ''' <summary>
  ''' create folder if it does not exist yet.
  ''' </summary>
  ''' <param name="folder"></param>
  ''' <returns>Integer: error code</returns>
  ''' <remarks></remarks>
  Public Function CreateFolder(ByVal folder As String) As Int32

    ' Returns 0 when the folder exists or was created, -1 otherwise.
    If Not Directory.Exists(folder) Then
      Try
        Directory.CreateDirectory(folder)
      Catch ex As Exception
        Return -1
      End Try
    End If

    Return 0
  End Function

  ''' <summary>
  ''' create file and insert header for appending samples.
  ''' </summary>
  ''' <param name="fullpath"></param>
  ''' <returns>Integer: error code</returns>
  ''' <remarks></remarks>
  Public Function CreateFile(ByVal fullpath As String) As Int32

    writecounter = 0

    Try
      ' FileMode.Create truncates an existing file; FileShare.None blocks other openers until it
      ' is closed.
      targetstream = New FileStream(fullpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
    Catch ex As Exception
      Return -1
    End Try

    Dim header As Byte() = New Byte(ATSHEADERSIZE - 1) {}

    header(0) = &HA
    header(1) = &HA
    header(2) = &HA
    If (encryptor Is Nothing) Then
      header(3) = &HB
    Else
      header(3) = &HC
    End If

    'header(4-7) counts the total number of samples in the file.

    Try
      targetstream.Write(header, 0, ATSHEADERSIZE)
    Catch ex As Exception
      ' A file whose header could not be written is removed rather than left behind.
      safefileclose(targetstream)
      safefiledelete(fullpath)
      Return -1
    End Try

    Return 0
  End Function

  ''' <summary>
  ''' write samples to current file.
  ''' </summary>
  ''' <param name="data"></param>
  ''' <param name="datasize"></param>
  ''' <returns>Integer: error code</returns>
  ''' <remarks></remarks>
  Public Function WriteSample(ByVal data() As Byte, ByVal datasize As Int32) As Int32

    Dim decrypted As Boolean
    Dim decrypteddata As Byte() = Nothing
    Dim encrypteddata As Byte() = Nothing
    Dim encrypteddatasize As Int32 = Nothing
    Dim writedata As Byte()
    Dim writedatasize As Int32

    If targetstream Is Nothing Then
      Return -1
    End If

    ' Byte 1 marks the sample: &HCC unencrypted, &HCD encrypted; any other value is rejected with
    ' -1.
    Select Case data(1)
      Case &HCC
        decrypted = False
      Case &HCD
        decrypted = True
      Case Else
        Return -1
    End Select

    ' Bytes 14-17 hold the decrypted sample length, used as the write size after decryption.
    Dim samplesize As Int32 = BitConverter.ToInt32(data, 14)
    ' Result 1 is not negative, so callers keep going; the sample is neither written nor counted.
    If decrypted Then
      If decryptor Is Nothing Then
        Return 1 ''return silently if encrypted sample cannot be decrypted.
      End If

      decrypteddata = decryptor.DecryptSampleData(data, datasize, samplesize)
      If decrypteddata Is Nothing Then
        Return 1 ''return silently if sample cannot be decrypted; encryption-key might not match.
      End If

      writedata = decrypteddata
      writedatasize = samplesize
    Else
      writedata = data
      writedatasize = datasize
    End If

    ' Applies to unencrypted input and to decrypted samples alike.
    If Not encryptor Is Nothing Then
      encrypteddata = encryptor.EncryptSampleData(writedata, writedatasize, encrypteddatasize)
      writedata = encrypteddata
      writedatasize = encrypteddatasize
    End If

    Try
      targetstream.Write(writedata, 0, writedatasize)
    Catch ex As Exception
      Return -1
    End Try

    'increment samplecounter
    writecounter += 1

    Return 0
  End Function

  ''' <summary>
  ''' closes the active file.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CloseFile()

    If Not targetstream Is Nothing Then
      'write total number samples back in header
      Try
        ' The count goes at offset 4 in machine byte order; failures are ignored so the stream
        ' still closes. The closed stream stays referenced, so WriteSample returns -1 until
        ' CreateFile runs again.
        targetstream.Seek(4, SeekOrigin.Begin)
        targetstream.Write(BitConverter.GetBytes(writecounter), 0, 4)
      Catch ex As Exception
      End Try
    End If

    'close the file
    safefileclose(targetstream)

  End Sub

  Private Sub safefileclose(ByVal filestream As FileStream)

    'close the specified file, take care of exceptions
    If Not filestream Is Nothing Then
      Try
        filestream.Close()
      Catch ex As Exception
      End Try
    End If

  End Sub

  Private Sub safefiledelete(ByVal fullpath As String)

    'delete the specified file, take care of exceptions
    Try
      File.Delete(fullpath)
    Catch ex As Exception
    End Try

  End Sub

End Class
