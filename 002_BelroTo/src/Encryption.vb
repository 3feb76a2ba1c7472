''' <summary>
''' One symmetric cipher for the stored passwords: AES with a key derived from the key text by
''' SHA-256 and a fresh IV in front of each Base64 result.
''' </summary>
Public Module Encryption

    Public Function Decrypt(strText As String, strKey As String) As String
        Return crypt.DecryptStr(strText, strKey)
    End Function

    Public Class crypt

        Public Shared Function EncryptStr(strText As String, strKey As String) As String
            Using aesAlg As Security.Cryptography.Aes = NewAes(strKey), encAes = aesAlg.CreateEncryptor()
                Dim bytText As Byte() = Text.Encoding.UTF8.GetBytes(strText)
                ' The result is the 16-byte IV followed by the ciphertext. Each call gets a new
                ' random IV, so equal texts encrypt differently and stored values cannot be
                ' compared as text.
                Return Convert.ToBase64String(aesAlg.IV.Concat(encAes.TransformFinalBlock(bytText, 0, bytText.Length)).ToArray())
            End Using
        End Function

        Public Shared Function DecryptStr(strText As String, strKey As String) As String
            Dim bytData As Byte() = Convert.FromBase64String(strText)
            Using aesAlg As Security.Cryptography.Aes = NewAes(strKey)
                ' The first 16 bytes, one AES block, come back as the IV; input that is not
                ' Base64, or that decodes to fewer than 16 bytes, throws.
                aesAlg.IV = bytData.Take(16).ToArray()
                Using decAes = aesAlg.CreateDecryptor()
                    Return Text.Encoding.UTF8.GetString(decAes.TransformFinalBlock(bytData, 16, bytData.Length - 16))
                End Using
            End Using
        End Function

        Private Shared Function NewAes(strKey As String) As Security.Cryptography.Aes
            Dim aesAlg As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                ' SHA-256 always gives 32 bytes, so any key text yields an AES-256 key, and the
                ' same text always yields the same key.
                aesAlg.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(strKey))
            End Using
            Return aesAlg
        End Function

    End Class

End Module
