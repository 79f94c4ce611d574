Imports Microsoft.VisualBasic
Imports System
Imports System.IO.Compression
Imports System.Text
Imports System.Security.Cryptography

Public Class clsCompression
    ''' <summary>
    ''' Triple DES cipher whose key, mode and padding are set once by the constructor and then
    ''' shared by every EncryptData and DecryptData call.
    ''' </summary>
    Private oAlgorithm As New TripleDESCryptoServiceProvider
    Private oEncryptProvider As New MD5CryptoServiceProvider
    Private oEncoding As Encoding = Encoding.UTF8

    Dim strSaltKey As String = ""
    ''' <summary>
    ''' Reassigned and disposed on every encrypt or decrypt call, so it holds nothing between calls.
    ''' </summary>
    Dim oCryptoTransform As ICryptoTransform = Nothing

    ''' <summary>
    ''' Mode and Padding are codes from 1 to 5; any other value keeps the provider default, which is
    ''' CBC mode and PKCS7 padding.
    ''' </summary>
    Public Sub New(SaltKey As String, Mode As Integer, Padding As Integer)
        strSaltKey = SaltKey
        InitialAlgorithm(Mode, Padding)
    End Sub

    Private Sub InitialAlgorithm(Mode As Integer, Padding As Integer)

        Dim arrPassword As Byte() = Nothing

        ' MD5 gives a 16-byte hash, which Triple DES accepts as a two-part 128-bit key. The same
        ' SaltKey therefore always gives the same key.
        arrPassword = oEncryptProvider.ComputeHash(oEncoding.GetBytes(strSaltKey))
        oAlgorithm.Key = arrPassword

        ' No IV is assigned, so modes that use one rely on the IV this provider instance
        ' generates. Decrypting elsewhere would need that same IV.
        If Mode = 1 Then
            oAlgorithm.Mode = CipherMode.CBC
        ElseIf Mode = 2 Then
            oAlgorithm.Mode = CipherMode.ECB
        ElseIf Mode = 3 Then
            oAlgorithm.Mode = CipherMode.OFB
        ElseIf Mode = 4 Then
            oAlgorithm.Mode = CipherMode.CFB
        ElseIf Mode = 5 Then
            oAlgorithm.Mode = CipherMode.CTS
        End If

        If Padding = 1 Then
            oAlgorithm.Padding = PaddingMode.None
        ElseIf Padding = 2 Then
            oAlgorithm.Padding = PaddingMode.PKCS7
        ElseIf Padding = 3 Then
            oAlgorithm.Padding = PaddingMode.Zeros
        ElseIf Padding = 4 Then
            oAlgorithm.Padding = PaddingMode.ANSIX923
        ElseIf Padding = 5 Then
            oAlgorithm.Padding = PaddingMode.ISO10126
        End If

        ' The hasher is cleared here and not used again, so the key can only be set once per
        ' instance.
        oEncryptProvider.Clear()

    End Sub

    Public Function EncryptData(Data As String) As String

        Dim arrPlainText As Byte() = Nothing
        Dim arrEncryptText As Byte() = Nothing
        Dim strEncryptResult As String = ""

        arrEncryptText = Nothing
        arrPlainText = Nothing

        Try

            arrPlainText = oEncoding.GetBytes(Data)
            oCryptoTransform = oAlgorithm.CreateEncryptor()
            ' With padding code 1 (None), the input must be a multiple of 8 bytes or this throws.
            ' With PKCS7, 3 bytes become one 8-byte block.
            arrEncryptText = oCryptoTransform.TransformFinalBlock(arrPlainText, 0, arrPlainText.Length)
            oCryptoTransform.Dispose()
            ' That 8-byte block becomes 12 Base64 characters.
            strEncryptResult = Convert.ToBase64String(arrEncryptText, 0, arrEncryptText.Length)

        Catch ex As Exception
            ' Only the message is kept, prefixed with this method's signature; the original
            ' exception is not attached.
            Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try

        Return strEncryptResult

    End Function

    Public Function DecryptData(Data As String) As String

        Dim arrEncryptText As Byte() = Nothing
        Dim arrPlainText As Byte() = Nothing
        Dim strDecryptResult As String = ""

        arrEncryptText = Nothing
        arrPlainText = Nothing

        Try

            arrEncryptText = Convert.FromBase64String(Data)
            oCryptoTransform = oAlgorithm.CreateDecryptor()
            arrPlainText = oCryptoTransform.TransformFinalBlock(arrEncryptText, 0, arrEncryptText.Length)
            oCryptoTransform.Dispose()
            ' Zero padding is not stripped on decryption, so trailing zero bytes come back as null
            ' characters.
            strDecryptResult = Encoding.UTF8.GetString(arrPlainText)

        Catch ex As Exception
            Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try

        Return strDecryptResult

    End Function

End Class

Public Class RequestInfoItem
    Public server_variables As String = ""
    Public remote_host As String = ""
    Public remote_addr As String = ""
    Public local_addr As String = ""
    Public http_client_ip As String = ""
    Public user_agent As String = ""
    Public server_info As String = ""
    Public url As String = ""
    Public ab_uri As String = ""
    Public server_protocol As String = ""
    Public is_secure_connection As String = ""
    Public scheme As String = ""
End Class
