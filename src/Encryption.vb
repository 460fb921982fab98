Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Public Class Encryption
    ''' <summary>
    ''' The key's UTF-8 bytes must be 16, 24 or 32 bytes long, as AES requires; any other length
    ''' raises an exception, which yields "".
    ''' </summary>
    Public Shared Function AESEncrypt(ByVal InputText As String, ByVal Key As String) As String
        Dim AESProvider As New AesCryptoServiceProvider()
        Dim oOutputStream As New MemoryStream
        Dim oCrStream As CryptoStream
        Dim btMsg() As Byte
        Dim btFinal() As Byte
        Dim sFinal As String = ""

        Try
            btMsg = UTF8Encoding.UTF8.GetBytes(InputText)

            AESProvider.Key = UTF8Encoding.UTF8.GetBytes(Key)
            AESProvider.Mode = CipherMode.CBC
            AESProvider.Padding = PaddingMode.PKCS7


            ' A fresh IV is drawn on each call, so the same text and key give different output
            ' each time.
            AESProvider.GenerateIV()

            oCrStream = New CryptoStream(oOutputStream, AESProvider.CreateEncryptor, CryptoStreamMode.Write)

            oCrStream.Write(btMsg, 0, btMsg.Length)
            oCrStream.FlushFinalBlock()

            ' A 5-byte message pads to one 16-byte block; adding the 16-byte IV gives 32 bytes,
            ' which Base64 turns into 44 characters.
            ReDim btFinal((oOutputStream.ToArray.Length + AESProvider.IV.Length) - 1)

            oOutputStream.ToArray.CopyTo(btFinal, 0)
            ' The IV is appended after the ciphertext, not placed before it; AESDecrypt depends on
            ' this order.
            AESProvider.IV.CopyTo(btFinal, oOutputStream.ToArray.Length)

            oOutputStream.Close()

            sFinal = Convert.ToBase64String(btFinal)

            oCrStream.Close()
        Catch
            sFinal = ""
        End Try

        Return sFinal
    End Function

    ''' <summary>
    ''' Invalid Base64, a wrong key or key length, and bad padding all end in the catch and return
    ''' "".
    ''' </summary>
    Public Shared Function AESDecrypt(ByVal EncryptedText As String, ByVal Key As String) As String
        Dim AESProvider As New AesCryptoServiceProvider()
        Dim oOutputStream As New MemoryStream
        Dim oCrStream As CryptoStream
        Dim btInput() As Byte
        Dim btInitVector(0 To 15) As Byte

        Dim btCipherText() As Byte
        Dim sFinal As String = ""
        Try

            btInput = Convert.FromBase64String(EncryptedText)

            ' The upper bound Length-17 makes the array Length-16 bytes long, leaving the trailing
            ' 16 IV bytes out. Input shorter than 16 bytes throws and returns "".
            ReDim btCipherText(btInput.Length - 17)
            Array.Copy(btInput, btInput.Length - 16, btInitVector, 0, 16)
            Array.Copy(btInput, btCipherText, btInput.Length - 16)

            AESProvider.Key = UTF8Encoding.UTF8.GetBytes(Key)
            AESProvider.Mode = CipherMode.CBC
            AESProvider.Padding = PaddingMode.PKCS7
            AESProvider.IV = btInitVector


            oCrStream = New CryptoStream(oOutputStream, AESProvider.CreateDecryptor, CryptoStreamMode.Write)

            oCrStream.Write(btCipherText, 0, btCipherText.Length)
            oCrStream.FlushFinalBlock()
            sFinal = UTF8Encoding.UTF8.GetString(oOutputStream.ToArray)
            oCrStream.Close()
        Catch
            sFinal = ""
        End Try

        Return sFinal
    End Function
    ''' <summary>
    ''' Encrypts a string using the MD5 algorithm
    ''' </summary>
    ''' <param name="InputText">Text to encrypt</param>
    ''' <param name="IncludeHyphens">If true then the encrypted string is returned in the form 7d-5d-b7
    ''' </param>
    ''' <returns>Encrypted string</returns>
    Public Shared Function MD5Encrypt(ByVal InputText As String, ByVal IncludeHyphens As Boolean)
        Dim Hash() As Byte
        Dim Output As String
        Dim DataBuilder As New StringBuilder

        Output = ""
        Try
            ' MD5 always yields 16 bytes.
            Hash = MD5.Create().ComputeHash(UTF8Encoding.UTF8.GetBytes(InputText))

            For i As Integer = 0 To Hash.Length - 1
                DataBuilder.Append(Hash(i).ToString("x2"))
                ' Hyphens go only between bytes, so the result is 32 lowercase hex characters
                ' without them and 47 with them.
                If IncludeHyphens AndAlso i < Hash.Length - 1 Then
                    DataBuilder.Append("-")
                End If
            Next

            Output = DataBuilder.ToString
        Catch
            Output = ""
        End Try

        Return Output
    End Function
End Class
