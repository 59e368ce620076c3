' Stand-in for the Encryption library. The settings step that encrypts the password is not part
' of this project, so this stand-in fixes one plain scheme: the text is Base64 of AES-128-CBC with
' PKCS7 padding under the key and IV below, and the result is the UTF-8 plain text. README.md shows
' the openssl command that makes such a value.
Namespace Encryption
    Public Class Encryption
        Private Const KeyHex As String = "4f44424353a6c5d1e2f30718293a4b5c"
        Private Const IvHex As String = "5a6b7c8d9eafb0c1d2e3f40516273849"

        ' Throws when the text is not Base64 or does not decrypt under the key.
        Public Function Decrypt(ByVal text As String) As String
            Dim data As Byte() = Convert.FromBase64String(text)
            Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                Using decryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateDecryptor(FromHex(KeyHex), FromHex(IvHex))
                    Return System.Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
                End Using
            End Using
        End Function

        Private Shared Function FromHex(ByVal hex As String) As Byte()
            Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        End Function
    End Class
End Namespace
