Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encryption of samples and of short strings. A sample keeps its 28-byte header, byte 1 becomes
''' &amp;HCD and bytes 14-17 keep the plain length; the payload is AES-256 in counter mode (key =
''' SHA-256 of the given key, counter block = header bytes 2-5 and 18-25, that a relabelled
''' absolute time leaves alone, and a block number), so the
''' encrypted sample is as long as the plain one.
''' </summary>
Public Class cCrypt
    Private ReadOnly aes As Aes

    Public Sub New(ByVal key As Byte())
        aes = Aes.Create()
        aes.Mode = CipherMode.ECB
        aes.Padding = PaddingMode.None
        Using sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(If(key, New Byte() {}))
        End Using
    End Sub

    Public Function EncryptSampleData(ByVal data As Byte(), ByVal size As Integer, ByRef outsize As Integer) As Byte()
        outsize = 0
        If data Is Nothing OrElse size < cSample.HEADERSIZE OrElse size > data.Length Then Return Nothing
        Dim result As Byte() = transform(data, size)
        result(1) = &HCD
        Buffer.BlockCopy(BitConverter.GetBytes(size), 0, result, 14, 4)
        outsize = size
        Return result
    End Function

    ''' <summary>The plain sample, or Nothing when data is not an encrypted sample of plainsize bytes.</summary>
    Public Function DecryptSampleData(ByVal data As Byte(), ByVal datasize As Integer, ByVal plainsize As Integer) As Byte()
        If data Is Nothing OrElse datasize < cSample.HEADERSIZE OrElse datasize > data.Length OrElse plainsize <> datasize Then Return Nothing
        If data(0) <> &HCC OrElse data(1) <> &HCD Then Return Nothing
        Dim result As Byte() = transform(data, datasize)
        result(1) = &HCC
        Return result
    End Function

    Private Function transform(ByVal data As Byte(), ByVal size As Integer) As Byte()
        Dim result(size - 1) As Byte
        Buffer.BlockCopy(data, 0, result, 0, size)
        Dim counter(15) As Byte
        Dim stream(15) As Byte
        Buffer.BlockCopy(data, 2, counter, 0, 4)
        Buffer.BlockCopy(data, 18, counter, 4, 8)
        Using encryptor As ICryptoTransform = aes.CreateEncryptor()
            Dim block As Integer = 0
            For offset As Integer = cSample.HEADERSIZE To size - 1 Step 16
                Buffer.BlockCopy(BitConverter.GetBytes(block), 0, counter, 12, 4)
                encryptor.TransformBlock(counter, 0, 16, stream, 0)
                For i As Integer = 0 To Math.Min(16, size - offset) - 1
                    result(offset + i) = result(offset + i) Xor stream(i)
                Next
                block += 1
            Next
        End Using
        Return result
    End Function

    Private Shared Function stringaes() As Aes
        Dim result As Aes = Aes.Create()
        Using sha As SHA256 = SHA256.Create()
            result.Key = sha.ComputeHash(Encoding.UTF8.GetBytes("atscommon.cCrypt"))
        End Using
        Return result
    End Function

    ''' <summary>Base64 of a 16-byte IV and the AES-CBC cipher text of the UTF-8 text.</summary>
    Public Shared Function EncryptString(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Using aes As Aes = stringaes()
            aes.GenerateIV()
            Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                Dim cipher As Byte() = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                Dim result(15 + cipher.Length) As Byte
                Buffer.BlockCopy(aes.IV, 0, result, 0, 16)
                Buffer.BlockCopy(cipher, 0, result, 16, cipher.Length)
                Return Convert.ToBase64String(result)
            End Using
        End Using
    End Function

    ''' <summary>The inverse of EncryptString; "" for an empty or undecodable text.</summary>
    Public Shared Function DecryptString(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Try
            Dim data As Byte() = Convert.FromBase64String(text)
            If data.Length < 32 Then Return ""
            Using aes As Aes = stringaes()
                Dim iv(15) As Byte
                Buffer.BlockCopy(data, 0, iv, 0, 16)
                aes.IV = iv
                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As FormatException
            Return ""
        Catch ex As CryptographicException
            Return ""
        End Try
    End Function
End Class

Public Class cHash
    ''' <summary>SHA-256 of the SHA-256 of the UTF-8 text (a 32-byte key).</summary>
    Public Shared Function DoubleHashString(ByVal text As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(sha.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))))
        End Using
    End Function
End Class
