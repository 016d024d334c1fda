Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
    ''' <summary>
    ''' Encrypts a licence record to Base64 text and back with AES (CBC, PKCS7). The key and IV bytes given
    ''' are brought to AES's sizes by SHA-256 and MD5.
    ''' </summary>
    Friend Class StringCipher

        Private ReadOnly m_Aes As SymmetricAlgorithm = Aes.Create()

        Public Sub New(ByVal key() As Byte, ByVal iv() As Byte)
            Using sha As SHA256 = SHA256.Create(), md As MD5 = MD5.Create()
                m_Aes.Key = sha.ComputeHash(key)
                m_Aes.IV = md.ComputeHash(iv)
            End Using
        End Sub

        Public Function Encrypt(ByVal strText As String) As String
            Dim data() As Byte = Encoding.UTF8.GetBytes(strText)
            Using enc As ICryptoTransform = m_Aes.CreateEncryptor()
                Return Convert.ToBase64String(enc.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>A text that is no record under this key (empty, not Base64, no whole number of blocks, or not decrypting) gives "".</summary>
        Public Function Decrypt(ByVal strText As String) As String
            If strText = "" Then Return ""
            Try
                Dim data() As Byte = Convert.FromBase64String(strText)
                Using dec As ICryptoTransform = m_Aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
                End Using
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException OrElse TypeOf ex Is ArgumentException
                Return ""
            End Try
        End Function

    End Class
End Namespace
