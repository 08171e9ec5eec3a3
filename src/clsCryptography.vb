Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class clsCryptography


    ''' <summary>
    ''' Shared key bytes, refilled from stringKey at the start of each Encrypt or Decrypt call.
    ''' </summary>
    Private Shared key() As Byte = {}
    Private Shared IV() As Byte = {&H26, &H37, &HCE, &H30, &H1C, &H40, &H14, &H10}
    Private Shared stringKey As String = "CHANGE_ME_KEY"

    Public Shared Function Encrypt(ByVal text As String) As String
        Try
            ' DES takes an 8-byte key, so only the first eight characters of stringKey become the
            ' key bytes.
            key = Encoding.UTF8.GetBytes(stringKey.Substring(0, 8))

            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte

            inputByteArray = Encoding.UTF8.GetBytes(text)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock pads and writes the last block; without it, ms would lack the final
            ' ciphertext bytes.
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
        End Try
        ' Reached only when encryption throws, so callers get an empty string instead of an
        ' exception.
        Return String.Empty
    End Function

    Public Shared Function Decrypt(ByVal text As String) As String
        Try
            ' The input "0" yields an empty string, as does any text that is not valid Base64 or
            ' fails decryption.
            If text <> "0" Then
                key = Encoding.UTF8.GetBytes(stringKey.Substring(0, 8))

                Dim des As New DESCryptoServiceProvider()
                Dim inputByteArray() As Byte

                inputByteArray = Convert.FromBase64String(text)
                Dim ms As New MemoryStream()
                Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()
                Return Encoding.UTF8.GetString(ms.ToArray())
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

End Class
