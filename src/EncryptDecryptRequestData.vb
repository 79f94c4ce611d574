Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Text

Public Class EncryptDecryptRequestData


    Dim strSaltKey As String = "SALT_KEY_PLACEHOLDER" 'ค่าคงที่ ตายตัว
    Dim oEncoding As System.Text.UTF8Encoding = Nothing
    Dim oRcipher As RijndaelManaged = Nothing
    Dim oKey() As Byte
    Dim oPwd() As Byte
    Dim oIvBytes() As Byte
    Dim OIv() As Byte 'Byte array to hold the initialization vector (16 bytes) to be used for the crypto algorithm


    Private Sub InitialAlgorithm()

        Try
            If (oEncoding IsNot Nothing) Then
                oEncoding = Nothing
            End If
            oEncoding = New System.Text.UTF8Encoding()


            If Not oRcipher Is Nothing Then
                oRcipher.Dispose()
                oRcipher = Nothing
            End If
            oRcipher = New RijndaelManaged()


            oRcipher.Mode = CipherMode.CBC
            oRcipher.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            oRcipher.KeySize = 256
            oRcipher.BlockSize = 128


            'Key holds 32 bytes, IV holds 16 bytes
            oKey = New Byte(32 - 1) {} '
            OIv = New Byte(16 - 1) {}

            oIvBytes = New Byte(16 - 1) {}


        Catch ex As Exception
            Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try
    End Sub 'InitialAlgorithm

    Private Function GetHashSha256(ByVal strKey As String) As String

        'Returns the first 32 hex characters of the SHA-256 hash of the key
        Dim oSha256 As SHA256Managed


        Dim arrayBytes() As Byte = Me.oEncoding.GetBytes(strKey)
        Dim arrayShaBytes() As Byte
        Dim len_text As Integer

        oSha256 = New SHA256Managed()

        arrayShaBytes = oSha256.ComputeHash(arrayBytes)

        len_text = 32

        Dim oSb As StringBuilder = New StringBuilder()
        Dim strHashSha256 As String = ""
        If strKey Is Nothing Then
            strKey = ""
        End If
        strKey = strKey.Trim()
        For Each b As Byte In arrayShaBytes
            oSb.Append(String.Format("{0:x2}", b))
        Next
        strHashSha256 = oSb.ToString().Trim()
        If (len_text > strHashSha256.Length) Then
            strHashSha256 = strHashSha256
        Else
            strHashSha256 = strHashSha256.Substring(0, len_text) 'Get Only the Requrie Lenght from first to requie lenght
        End If

        GetHashSha256 = strHashSha256

    End Function 'getHashSha256


    'Encrypts the input text and returns it as a Base64 string
    Function Encrypt(ByVal strInPutText As String) As String
        'Created Date: 11/10/2018
        'Deployed Date: 11/10/2018
        Dim strCipherText As String
        strCipherText = ""
        Dim strVector As String


        strVector = ""

        Dim arrayBytesPlainText() As Byte
        Dim oGetedCipherTextByteArray() As Byte


        Dim iNumLen_oPwd As Integer
        Dim numLenOfIvBytes As Integer

        arrayBytesPlainText = Nothing
        oGetedCipherTextByteArray = Nothing

        iNumLen_oPwd = 0
        numLenOfIvBytes = 0

        Try

            If (strInPutText Is Nothing) Then
                strInPutText = ""
            End If
            strInPutText = strInPutText.Trim()
            If strInPutText <> "" Then

                'Call up Initial oRcipher value
                InitialAlgorithm()

                'Convert password string into byte array
                oPwd = oEncoding.GetBytes(GetHashSha256(strSaltKey))

                'Convert vecStr into byte array
                oIvBytes = oEncoding.GetBytes(strVector)


                'Copy no more bytes than the key (32) and the IV (16) can hold
                iNumLen_oPwd = oPwd.Length 'Get the  integer value for Length Byte Array
                If iNumLen_oPwd > oKey.Length Then
                    iNumLen_oPwd = oKey.Length
                End If

                numLenOfIvBytes = oIvBytes.Length 'Get the  integer value for Length Byte Array
                If numLenOfIvBytes > OIv.Length Then
                    numLenOfIvBytes = OIv.Length
                End If

                System.Array.Copy(oPwd, oKey, iNumLen_oPwd)
                System.Array.Copy(oIvBytes, OIv, numLenOfIvBytes)


                oRcipher.Key = oKey

                oRcipher.IV = OIv


                'Start encryption process
                'Convert string into byte array
                arrayBytesPlainText = oEncoding.GetBytes(strInPutText)


                '// transform string into encrypted byte array
                Using oTransform As ICryptoTransform = oRcipher.CreateEncryptor()
                    oGetedCipherTextByteArray = oTransform.TransformFinalBlock(arrayBytesPlainText, 0, arrayBytesPlainText.Length)
                End Using

                '// get Base64 string from encrypted byte array
                strCipherText = Convert.ToBase64String(oGetedCipherTextByteArray)

                'End encryption Process, raise release resource back to OS
                oRcipher.Dispose()
            End If

        Catch ex As Exception
            Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try
        Encrypt = strCipherText
    End Function
    Function Decrypt(ByVal strInPutText As String) As String

        Dim strPlainText As String
        strPlainText = ""
        Dim strVector As String

        strVector = ""  'IV string


        Dim CipherByteArray() As Byte
        Dim oByteArrayTxtDesC() As Byte

        Dim numLenOfPwd As Integer
        Dim numLenOfIvBytes As Integer

        oByteArrayTxtDesC = Nothing
        CipherByteArray = Nothing

        numLenOfPwd = 0
        numLenOfIvBytes = 0

        Try

            If (strInPutText Is Nothing) Then
                strInPutText = ""
            End If
            strInPutText = strInPutText.Trim()
            If strInPutText <> "" Then

                'Initial ora Rcipher key container
                InitialAlgorithm()


                'Convert password string into byte array
                oPwd = oEncoding.GetBytes(GetHashSha256(strSaltKey))


                'Convert vecStr into byte array
                oIvBytes = oEncoding.GetBytes(strVector)


                'Copy no more bytes than the key (32) and the IV (16) can hold
                numLenOfPwd = oPwd.Length
                If numLenOfPwd > oKey.Length Then
                    numLenOfPwd = oKey.Length
                End If

                numLenOfIvBytes = oIvBytes.Length
                If numLenOfIvBytes > OIv.Length Then
                    numLenOfIvBytes = OIv.Length
                End If

                System.Array.Copy(oPwd, oKey, numLenOfPwd)
                System.Array.Copy(oIvBytes, OIv, numLenOfIvBytes)


                oRcipher.Key = oKey

                oRcipher.IV = OIv


                'Start decryption process
                'Convert common format base64 text into byte array
                CipherByteArray = Convert.FromBase64String(strInPutText)

                '// decrypt transformed message
                Using oTransform As ICryptoTransform = oRcipher.CreateDecryptor()
                    oByteArrayTxtDesC = oTransform.TransformFinalBlock(CipherByteArray, 0, CipherByteArray.Length)
                End Using



                strPlainText = oEncoding.GetString(oByteArrayTxtDesC)

                'End decryption process, release resource back to OS
                oRcipher.Dispose()

            End If


        Catch ex As Exception
            Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try

        Decrypt = strPlainText

    End Function

End Class
