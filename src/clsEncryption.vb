Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.HttpRequest
Imports System.Data.SqlClient

''' <summary>
''' Summary description for clsEncryption
''' </summary>
Public Class clsEncryption
    Private Const Base64Chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789/"
    Private Shared ReadOnly keyEncryptionQueryStringParam As String = System.Configuration.ConfigurationManager.AppSettings("QueryStringEncryptionKey")

    Public Shared Function EncryptionQueryStringParam(str As String) As String
        Return EncryptionBase64Chars(str, keyEncryptionQueryStringParam)
    End Function

    Public Shared Function DecryptionQueryStringParam(str As String) As String
        Return DecryptionBase64Chars(str, keyEncryptionQueryStringParam)
    End Function

    Public Shared Function EncryptionBase64Chars(str As String, key As String) As String
        Dim ret As Object, EncryptedMD5Key As String = key
        Dim ret2 As Object
        Try
            Dim i As Object, r As Object, m As Object, c As Object, s As Object, t As Object, x As Object, y As Object
            ret = str
            ret = MD5Encrypt(str, key, True)
            For c = 1 To Len(ret) Step 3
                i = Asc(Mid(ret, c, 1))
                r = Asc(Mid(ret, c + 1, 1) + Chr(0))
                m = Asc(Mid(ret, c + 2, 1) + Chr(0))
                s = Int(i / 4)
                t = ((i And 3) * 16) + Int(r / 16)
                If (Len(ret) >= c + 1) Then x = ((r And 15) * 4) + Int(m / 64) Else x = -1
                If (Len(ret) >= c + 2) Then y = m And 63 Else y = -1
                ret2 = ret2 + mimeencode(s) + mimeencode(t) + mimeencode(x) + mimeencode(y)
            Next

        Catch ex As Exception

        End Try
        Return ret2
    End Function
    Public Shared Function DecryptionBase64Chars(strIn As String, key As String) As String
        Dim ret As Object = ""
        Try
            Dim c, x1, x2, x3, x4 As Object
            For c = 1 To Len(strIn) Step 4
                x1 = mimedecode(Mid(strIn, c, 1))
                x2 = mimedecode(Mid(strIn, c + 1, 1))
                x3 = mimedecode(Mid(strIn, c + 2, 1))
                x4 = mimedecode(Mid(strIn, c + 3, 1))
                If (x2 >= 0) Then ret = ret + Chr((((x1 * 4) + Int(x2 / 16)) And 255))
                If (x3 >= 0) Then ret = ret + Chr((((x2 * 16) + Int(x3 / 4)) And 255))
                If (x4 >= 0) Then ret = ret + Chr((((x3 * 64) + x4) And 255))
            Next
            ret = MD5Decrypt(ret, key, True)
        Catch ex As Exception
            Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try
        Return ret
    End Function

    Private Shared Function mimeencode(intIn As Object) As Object
        Dim ret = ""
        If intIn >= 0 Then ret = Mid(Base64Chars, intIn + 1, 1)
        Return ret
    End Function
    Private Shared Function mimedecode(strIn As Object) As Object
        If Len(strIn) = 0 Then Return -1
        Return InStr(Base64Chars, strIn, CompareMethod.Binary) - 1
    End Function

    Private Shared Function MD5Encrypt(ByVal toEncrypt As String, ByVal key As String, ByVal useHashing As Boolean) As String
        Dim keyArray() As Byte
        Dim toEncryptArray() As Byte = UTF8Encoding.UTF8.GetBytes(toEncrypt)
        'If hashing use get hashcode regards to your key
        If useHashing Then
            'Compute the MD5 hash.
            Dim hashmd5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
            keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key))
        Else
            'if not hashing then get key regards to your key
            keyArray = UTF8Encoding.UTF8.GetBytes(key)
        End If

        'set the secret key for the tripleDES algorithm 
        Dim tdes As New System.Security.Cryptography.TripleDESCryptoServiceProvider()

        tdes.Key = keyArray
        tdes.Mode = System.Security.Cryptography.CipherMode.ECB
        tdes.Padding = System.Security.Cryptography.PaddingMode.PKCS7

        'transform the specified region of bytes array to resultArray
        Dim cTransform As ICryptoTransform = tdes.CreateEncryptor()
        Dim resultArray() As Byte = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length)
        Return Convert.ToBase64String(resultArray, 0, resultArray.Length)
    End Function

    Private Shared Function MD5Decrypt(ByVal toDecrypt As String, ByVal key As String, ByVal useHashing As Boolean) As String
        Dim keyArray() As Byte
        Dim toDecryptArray() As Byte = Convert.FromBase64String(toDecrypt)
        'if hashing was used get hashcode regards to your key
        If useHashing Then
            'create an instance of MD5CryptoServiceProvider which will be used to compute the HashKey given a string (your key)
            Dim hashmd5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
            keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key))
        Else
            'if hashing was not implemented get the byte code of the key
            keyArray = UTF8Encoding.UTF8.GetBytes(key)
        End If
        'set the secret key for the tripleDES algorithm 
        Dim tdes As New System.Security.Cryptography.TripleDESCryptoServiceProvider()

        tdes.Key = keyArray
        tdes.Mode = System.Security.Cryptography.CipherMode.ECB
        tdes.Padding = System.Security.Cryptography.PaddingMode.PKCS7
        'create a ICryptoTransform that can be used to decrypt our recently encrypted data
        Dim cTransform As ICryptoTransform = tdes.CreateDecryptor()
        Dim resultArray() As Byte = cTransform.TransformFinalBlock(toDecryptArray, 0, toDecryptArray.Length)
        'return the Clear decrypted TEXT
        Return UTF8Encoding.UTF8.GetString(resultArray)
    End Function

End Class
