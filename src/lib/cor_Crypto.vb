Imports System.Security.Cryptography

Namespace Global.cor_Crypto

    Public Class clsDecryption

        Private ReadOnly bytKey() As Byte = Encoding.ASCII.GetBytes("wsAuth-Key:3DES/24bytes!")
        ''' <summary>
        ''' The key is 24 ASCII bytes and the IV 8, the key and block sizes TripleDES takes.
        ''' </summary>
        Private ReadOnly bytIV() As Byte = Encoding.ASCII.GetBytes("wsAuthIV")

        ' Base64 text, decrypted with TripleDES, read as UTF-8
        Public Function TripleDESDecrypt(ByVal strText As String) As String

            Dim objTripleDES As New TripleDESCryptoServiceProvider
            ' Invalid Base64 throws here, before any decryption; text not made with this key and
            ' IV normally fails padding in TransformFinalBlock and throws.
            Dim bytText() As Byte = Convert.FromBase64String(strText)

            Try
                Return Encoding.UTF8.GetString(objTripleDES.CreateDecryptor(bytKey, bytIV).TransformFinalBlock(bytText, 0, bytText.Length))
            Finally
                objTripleDES = Nothing
            End Try

        End Function

    End Class

    Public Class clsEncryption
    End Class

End Namespace
