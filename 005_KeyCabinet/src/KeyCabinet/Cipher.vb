Imports System.Security.Cryptography
Imports System.Text

Namespace KeyCabinet
''' <summary>
''' Encrypts the licence file text: AES-CBC under the given key bytes, a random IV in front, the
''' whole in Base64. The key must be an AES key size (16, 24 or 32 bytes); any other key throws.
''' </summary>
Friend NotInheritable Class Cipher
    Private Sub New()
    End Sub

    Friend Shared Function Encrypt(plainText As String, key As Byte()) As String
        Using aes As Aes = Aes.Create()
            aes.Key = key
            aes.GenerateIV()
            Using encryptor = aes.CreateEncryptor()
                Dim plainBytes = Encoding.UTF8.GetBytes(If(plainText, String.Empty))
                Dim cipherBytes = encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                Return Convert.ToBase64String(aes.IV.Concat(cipherBytes).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Text that is not Base64 throws ArgumentException with ErrorLicenseFileInvalidBase64.
    ''' </summary>
    Friend Shared Function Decrypt(cipherText As String, key As Byte()) As String
        Dim allBytes As Byte()
        Try
            allBytes = Convert.FromBase64String(cipherText)
        Catch ex As FormatException
            Throw New ArgumentException(ApiConstants.ErrorLicenseFileInvalidBase64)
        End Try
        Using aes As Aes = Aes.Create()
            aes.Key = key
            Dim ivLength = aes.BlockSize \ 8
            If allBytes.Length <= ivLength Then Throw New CryptographicException(ApiConstants.ErrorLicenseDataMissing)
            aes.IV = allBytes.Take(ivLength).ToArray()
            Using decryptor = aes.CreateDecryptor()
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(allBytes, ivLength, allBytes.Length - ivLength))
            End Using
        End Using
    End Function
End Class
End Namespace
