Imports System.Security.Cryptography

''' <summary>
''' Encrypts and decrypts the lines of the saved settings with TripleDES, the key and IV taken from
''' SHA1 hashes of the given key.
''' </summary>
Public NotInheritable Class Simple3Des
    ''' <summary>
    ''' One provider holds the key and IV that both directions use, so text encrypted by one
    ''' instance can be decrypted by any instance built from the same key string.
    ''' </summary>
    Private TripleDes As New TripleDESCryptoServiceProvider

    Sub New(ByVal key As String)
        ' The default 192-bit key needs 24 bytes while SHA1 yields 20, so the hash is padded with
        ' four zero bytes. The IV is the first 8 bytes of a hash of a fixed input, so it is the
        ' same for every instance.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim hash() As Byte = New SHA1CryptoServiceProvider().ComputeHash(System.Text.Encoding.Unicode.GetBytes(key))
        ' ReDim Preserve keeps the leading bytes and cuts or extends the array to exactly length
        ' bytes, zero-filling any added ones.
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Public Function EncryptData(ByVal plaintext As String) As String
        Return Convert.ToBase64String(Transform(System.Text.Encoding.Unicode.GetBytes(plaintext), TripleDes.CreateEncryptor()))
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        ' Input must be Base64 made by EncryptData with the same key; malformed Base64 raises
        ' FormatException.
        Return System.Text.Encoding.Unicode.GetString(Transform(Convert.FromBase64String(encryptedtext), TripleDes.CreateDecryptor()))
    End Function

    Private Function Transform(ByVal data() As Byte, ByVal transformer As ICryptoTransform) As Byte()
        Using ms As New System.IO.MemoryStream, stream As New CryptoStream(ms, transformer, CryptoStreamMode.Write)
            stream.Write(data, 0, data.Length)
            ' FlushFinalBlock writes the padded last block, so ToArray returns the complete output
            ' before the streams are disposed.
            stream.FlushFinalBlock()
            Return ms.ToArray()
        End Using
    End Function
End Class
