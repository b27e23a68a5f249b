Namespace Encryption
    Public Class Encryption
        ''' <summary>
        ''' Decodes a stored card number. appSettings "CardKey" is the base64 of a 24-byte 3DES key; the
        ''' stored value is the base64 of an 8-byte IV followed by the CBC/PKCS7 ciphertext of the text (UTF-8).
        ''' </summary>
        Public Shared Function TripleDesDecode(encoded As String) As String
            Dim data = Convert.FromBase64String(encoded)
            Using des = Security.Cryptography.TripleDES.Create()
                des.Key = Convert.FromBase64String(ConfigurationManager.AppSettings("CardKey"))
                des.IV = data.Take(8).ToArray()
                Using dec = des.CreateDecryptor()
                    Return Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 8, data.Length - 8))
                End Using
            End Using
        End Function
    End Class
End Namespace
