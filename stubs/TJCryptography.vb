' Stand-in for the maker's JalraRix.TJPubLib library, which can't be had: only the two
' TJCryptography members that WBBinaryFileHandler calls, with real AES-CBC encryption.
' Key and IV bytes are hashes of the given strings; the cipher text is Base64.

Namespace JalraRix.TJPubLib.Security

    Public Class TJCryptography

        Public Shared Function EncryptString(ByVal plainText As String, ByVal key As String, ByVal iv As String) As String
            Using cipher As Aes = CreateCipher(key)
                Return Convert.ToBase64String(cipher.EncryptCbc(Encoding.UTF8.GetBytes(plainText), DeriveIV(iv)))
            End Using
        End Function

        Public Shared Function DecryptString(ByVal cipherText As String, ByVal key As String, ByVal iv As String) As String
            Using cipher As Aes = CreateCipher(key)
                Return Encoding.UTF8.GetString(cipher.DecryptCbc(Convert.FromBase64String(cipherText), DeriveIV(iv)))
            End Using
        End Function

        Private Shared Function CreateCipher(ByVal key As String) As Aes
            Dim cipher As Aes = Aes.Create()
            cipher.Key = SHA256.HashData(Encoding.UTF8.GetBytes(key))
            Return cipher
        End Function

        Private Shared Function DeriveIV(ByVal iv As String) As Byte()
            Return MD5.HashData(Encoding.UTF8.GetBytes(iv))
        End Function

    End Class

End Namespace
