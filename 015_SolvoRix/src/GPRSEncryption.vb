' Encrypts and decrypts short strings with AES (RijndaelManaged) for storing connection passwords.
' Both functions derive the same 16-byte key from the MD5 hash of the class constant's UTF-8
' bytes. Encryption takes a fresh random IV each call, writes it in front of the ciphertext and
' Base64-encodes the whole. Decryption reads the first 16 bytes back as the IV, and either
' function returns an empty string on any exception.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public Class GPRSEncryption

    Private Const C_PASSWORD As String = "ENCRYPTION_KEY_PLACEHOLDER"

    Public Shared Function AESEncrypt(ByVal strOrgText As String) As String

        Try

            Dim bOutBuff() As Byte
            Dim strRetString As String

            Dim crCrypted As System.Security.Cryptography.CryptoStream

            Dim sysRij As New System.Security.Cryptography.RijndaelManaged
            Dim sysMd5 As New System.Security.Cryptography.MD5CryptoServiceProvider

            Dim bKey() As Byte
            Dim bIV() As Byte

            bKey = sysMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(C_PASSWORD))
            sysMd5.Clear()

            sysRij.Key = bKey
            ' A new IV per call means the same text encrypts to a different string each time; the
            ' IV travels as the first 16 bytes of the output.
            sysRij.GenerateIV()
            bIV = sysRij.IV
            Dim strmOut As New MemoryStream
            strmOut.Write(bIV, 0, bIV.Length)

            crCrypted = New CryptoStream(strmOut, sysRij.CreateEncryptor(), CryptoStreamMode.Write)

            Dim buff1 As [Byte]() = Encoding.UTF8.GetBytes(strOrgText)

            crCrypted.Write(buff1, 0, buff1.Length)
            ' FlushFinalBlock writes the padded last block, so a 3-byte text becomes one 16-byte
            ' block and the output is 32 bytes, or 44 Base64 characters.
            crCrypted.FlushFinalBlock()

            ' Convert the buffer into a string and return it.
            bOutBuff = strmOut.ToArray
            strRetString = Convert.ToBase64String(bOutBuff)
            crCrypted.Close()

            sysRij.Clear()

            AESEncrypt = strRetString

        Catch ex As Exception

            Return ""

        End Try

    End Function

    Public Shared Function AESDecrypt(ByVal strEncryptionText As String) As String

        Try

            Dim sysRij As New RijndaelManaged
            ' 16 matches the IV length written by AESEncrypt, the default 128-bit block size.
            Dim RIVSIZE As Integer = 16
            Dim crDeCrypted As CryptoStream
            Dim bInData() As [Byte]
            Dim bOutBuff() As Byte
            Dim sysMd5 As New MD5CryptoServiceProvider
            Dim bKey() As Byte
            Dim bIV(RIVSIZE - 1) As Byte
            Dim lngRead As Integer
            Dim strRetString As String

            bKey = sysMd5.ComputeHash(Encoding.UTF8.GetBytes(C_PASSWORD))
            sysMd5.Clear()

            bInData = Convert.FromBase64String(strEncryptionText)
            Dim strmOut As New MemoryStream(bInData)

            ' Reading the IV advances the stream to position 16, so the decryptor sees only the
            ' ciphertext.
            strmOut.Read(bIV, 0, RIVSIZE)
            sysRij.IV = bIV
            sysRij.Key = bKey

            crDeCrypted = New CryptoStream(strmOut, sysRij.CreateDecryptor(), CryptoStreamMode.Read)

            ' The buffer has the stream length minus 15 elements, at least the ciphertext length,
            ' which the plaintext never exceeds. For 32 input bytes it holds 17, and the read
            ' returns 3 for a 3-byte text.
            ReDim bOutBuff(CInt(strmOut.Length) - RIVSIZE)
            lngRead = crDeCrypted.Read(bOutBuff, 0, bOutBuff.Length)
            strRetString = Encoding.UTF8.GetString(bOutBuff, 0, lngRead)
            crDeCrypted.Close()
            sysRij.Clear()

            AESDecrypt = strRetString

        Catch ex As Exception

            Return ""

        End Try


    End Function

End Class
