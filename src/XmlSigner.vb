Option Strict On

Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Turns a signature's XML into the text of its hidden stamp annotation in the PDF.
''' </summary>
Friend Class XmlSigner

        ''' <summary>
        ''' HMAC-SHA256 of the XML's UTF-8 bytes with the key text's UTF-8 bytes, as Base64.
        ''' </summary>
        Public Shared Function Hash(xml As String, key As String) As String
                Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
                        Return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(xml)))
                End Using
        End Function

        ''' <summary>
        ''' AES-256 (CBC) of the XML's UTF-8 bytes; the key is the SHA-256 of the key text. The random
        ''' IV comes in front of the cipher text, all as Base64.
        ''' </summary>
        Public Shared Function Encrypt(xml As String, key As String) As String
                Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                        aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
                        aes.GenerateIV()
                        Dim data As Byte() = Encoding.UTF8.GetBytes(xml)
                        Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
                        Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
                End Using
        End Function

End Class
