Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the key file's data: AES with the 16-byte MD5 of C_PASSWORD as the key; the stored
''' form is Base64 of the random IV followed by the ciphertext.
''' </summary>
Public Class Encryption

    ' Sample code: another key than the Pronto key
    Private Const C_PASSWORD As String = "YOUR_KEYFILE_ENCRYPTION_PASSWORD"

    Public Shared Function AESEncrypt(ByVal strOrgText As String) As String
        Dim oAes As New RijndaelManaged
        Dim MD5hasher As New MD5CryptoServiceProvider
        oAes.Key = MD5hasher.ComputeHash(Encoding.UTF8.GetBytes(C_PASSWORD))
        MD5hasher.Clear()

        ' The IV goes first, so the reader can take it back
        oAes.GenerateIV()
        Dim mStream As New MemoryStream
        mStream.Write(oAes.IV, 0, oAes.IV.Length)

        Dim encryptStream As New CryptoStream(mStream, oAes.CreateEncryptor(), CryptoStreamMode.Write)
        Dim plainText As Byte() = Encoding.UTF8.GetBytes(strOrgText)
        encryptStream.Write(plainText, 0, plainText.Length)
        encryptStream.FlushFinalBlock()

        Dim strReturn As String = Convert.ToBase64String(mStream.ToArray())
        encryptStream.Close()
        oAes.Clear()
        Return strReturn
    End Function
End Class
