Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Security.Cryptography


''' <summary>
''' Encrypts text to Base64 and back with DES, keyed by the first eight characters of a
''' caller-supplied string and the fixed IV below.
''' </summary>
Public Class Encryption64

    ''' <summary>
    ''' Overwritten on every call, so one instance must not serve concurrent calls with different
    ''' keys.
    ''' </summary>
    Private key() As Byte = {}
    Private IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
    Public Function DecryptFromBase64String(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String
        Dim inputByteArray(stringToDecrypt.Length) As Byte
        Try
            ' DES needs exactly 8 key bytes: a key string shorter than 8 characters, or one with
            ' characters taking several UTF-8 bytes, gives another length and creating the
            ' decryptor throws.
            key = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider()
            ' Replaces the array sized above; invalid Base64 throws FormatException here.
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As System.Security.Cryptography.CryptoStream = New CryptoStream(ms, _
            des.CreateDecryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock removes the padding; a wrong key usually fails here with a
            ' CryptographicException.
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray())
        Catch ex As System.Exception
            Throw
        End Try
    End Function
    Public Function EncryptToBase64String(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Try
            ' Derives the key the same way as DecryptFromBase64String, so the same key string
            ' decrypts the output.
            key = System.Text.Encoding.UTF8.GetBytes(Left(SEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As CryptoStream = New CryptoStream( _
            ms, des.CreateEncryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As System.Exception
            Throw
        End Try
    End Function

End Class
