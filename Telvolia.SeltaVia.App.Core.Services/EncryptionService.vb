Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Telvolia.SeltaVia.App

Public Module EncryptionService

    ''' <summary>
    ''' Default key, used whenever the caller's key is blank or whitespace.
    ''' </summary>
    Private Const CryptKey As String = "<CRYPT_KEY>"

    Public Function Encrypt(strText As String, Optional key As String = "") As String
        Dim byKey As Byte()
        ' Decrypt uses the same fixed 8-byte IV. Both values must match for decryption to succeed.
        Dim IV As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try
            Dim _key As String = CryptKey
            If Not String.IsNullOrWhiteSpace(key) Then
                _key = key
            End If

            ' Only the first 8 characters are used. DES needs exactly 8 key bytes, so a shorter
            ' key or multibyte characters make CreateEncryptor throw, and that exception reaches
            ' the caller.
            byKey = Encoding.UTF8.GetBytes(Left(_key, 8))

            Dim sourcestream = Encoding.UTF8.GetBytes(strText)
            Dim provider As DESCryptoServiceProvider = New DESCryptoServiceProvider()
            Dim stream As MemoryStream = New MemoryStream
            Dim cryptoStream As CryptoStream = New CryptoStream(stream,
                provider.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)

            cryptoStream.Write(sourcestream, 0, sourcestream.Length)
            cryptoStream.FlushFinalBlock()

            ' Returns the ciphertext as Base64, which Decrypt expects as its input.
            Encrypt = Convert.ToBase64String(stream.ToArray)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function Decrypt(strText As String, Optional key As String = "") As String
        Dim byKey As Byte()
        Dim IV As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        ' strText.Length is read outside the Try, so a Nothing input throws here rather than being
        ' returned.
        Dim inputByteArray(strText.Length) As Byte

        Try
            Dim _key As String = CryptKey
            If Not String.IsNullOrWhiteSpace(key) Then
                _key = key
            End If

            byKey = Encoding.UTF8.GetBytes(Left(_key, 8))
            Dim provider As DESCryptoServiceProvider = New DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(strText)
            Dim stream As MemoryStream = New MemoryStream
            Dim cryptoStream As CryptoStream = New CryptoStream(stream,
                provider.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)

            cryptoStream.Write(inputByteArray, 0, inputByteArray.Length)
            cryptoStream.FlushFinalBlock()

            Decrypt = Encoding.UTF8.GetString(stream.ToArray)
        Catch ex As Exception
            ' Any failure, such as input that is not Base64, a wrong key or bad padding, returns
            ' the input unchanged. Text that was never encrypted therefore comes back as is.
            Return strText
        End Try
    End Function

End Module
