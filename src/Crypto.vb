Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Entschlüsselt die Werte aus frprog.mdb.config: Base64-Text eines AES-128-ECB-Chiffrats (PKCS7),
''' der Schlüssel ist der MD5-Hash der UTF-8-Bytes des Schlüsseltextes.
''' </summary>
Module Crypto
    Const ODBC_KEY As String = "ODBC_KEY_PLACEHOLDER"

    Public Function DecryptINI(ByVal sValue As String, ByVal sKey As String) As String
        ' Ein leerer oder fehlender Wert ergibt "".
        If sValue = "" Then Return ""

        Dim b As Byte() = Convert.FromBase64String(sValue)
        Using oAes As Aes = Aes.Create()
            oAes.Key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(sKey))
            oAes.Mode = CipherMode.ECB
            oAes.Padding = PaddingMode.PKCS7
            Return Encoding.UTF8.GetString(oAes.CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    Public Function DecryptODBC(ByVal sValue As String) As String
        Return DecryptINI(sValue, ODBC_KEY)
    End Function
End Module
