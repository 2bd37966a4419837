' Stand-in for the missing LORVAVEX.PROCNASA framework: AES-256 encryption of text (Base64 output).
' The key is taken from the setting EncryptionKey of lorvavex.sys; no product key is shipped or recreated.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace LORVAVEX.PROCNASA.BusinessLayer
    ''' <summary>
    ''' The constructor is protected and every member is Shared, so the class is only used as a type
    ''' to inherit from, as the EVRERA class does.
    ''' </summary>
    Public Class CLS_Encryption
        Protected Sub New()
        End Sub

        Private Shared Function CreateAes() As Aes
            ' The key is read from GLOBAL.CONFIG on every call, so it must be loaded before
            ' Encrypt or AES256_Decrypt run, and a changed key applies at the next call.
            Dim secret = If([GLOBAL].CONFIG Is Nothing, "", [GLOBAL].CONFIG.EncryptionKey)
            If String.IsNullOrEmpty(secret) Then Throw New InvalidOperationException("CLS_Encryption: no hay EncryptionKey en la configuración.")
            Dim aes = System.Security.Cryptography.Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                ' The SHA-256 hash of the UTF-8 secret always gives 32 bytes, which is an AES-256
                ' key whatever the secret's length.
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(secret))
            End Using
            Return aes
        End Function

        ''' <summary>AES-256-CBC with a random IV that leads the Base64 output.</summary>
        Public Shared Function Encrypt(ByVal text As String) As String
            Using aes = CreateAes()
                ' A fresh random IV on each call makes the same text encrypt to a different output
                ' each time.
                aes.GenerateIV()
                Using ms As New MemoryStream()
                    ' The 16-byte IV goes first; AES256_Decrypt takes exactly these first 16 bytes
                    ' back.
                    ms.Write(aes.IV, 0, aes.IV.Length)
                    ' Closing the CryptoStream at End Using writes the final padded block, so
                    ' ms.ToArray must come after it. "abc" becomes 16 IV bytes plus one 16-byte
                    ' block, which is 32 bytes or 44 Base64 characters.
                    Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                        ' Nothing is encrypted as an empty string.
                        Dim data = Encoding.UTF8.GetBytes(If(text, ""))
                        cs.Write(data, 0, data.Length)
                    End Using
                    Return Convert.ToBase64String(ms.ToArray())
                End Using
            End Using
        End Function

        ''' <summary>Reverses Encrypt (same EncryptionKey).</summary>
        Public Shared Function AES256_Decrypt(ByVal cipherText As String) As String
            Dim data = Convert.FromBase64String(cipherText)
            Using aes = CreateAes()
                Dim iv(15) As Byte
                ' Input must decode to at least 16 bytes; shorter data makes Array.Copy throw.
                Array.Copy(data, iv, 16)
                aes.IV = iv
                Using ms As New MemoryStream(data, 16, data.Length - 16)
                    Using cs As New CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read)
                        Using sr As New StreamReader(cs, Encoding.UTF8)
                            Return sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
