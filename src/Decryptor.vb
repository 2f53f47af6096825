' Decrypts a Base64 string with AES and returns the plaintext decoded as UTF-8, using a key and IV
' built from the UTF-8 bytes of fixed strings.
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public Class Decryptor

    Function Decrypt(ByVal strPassword As String) As String

        Dim key As String = "YOUR_AES_KEY_16B"
        Dim initVector As String = "YOUR_AES_IV_16BY"

        ' Throws FormatException when the argument is not valid Base64.
        Dim Bytes() As Byte = Convert.FromBase64String(strPassword)
        Dim memStream As MemoryStream = New MemoryStream
        Dim aesProvider As AesCryptoServiceProvider = New AesCryptoServiceProvider
        ' CreateDecryptor needs the key's UTF-8 byte length to be a valid AES size (16, 24 or 32)
        ' and the IV's to be 16.
        Dim decryptStream As CryptoStream = New CryptoStream(memStream, aesProvider.CreateDecryptor(System.Text.Encoding.UTF8.GetBytes(key), System.Text.Encoding.UTF8.GetBytes(initVector)), CryptoStreamMode.Write)

        decryptStream.Write(Bytes, 0, Bytes.Length)
        ' Decrypts the last block and strips its padding; without this call the final plaintext
        ' bytes never reach memStream.
        decryptStream.FlushFinalBlock()

        Return Encoding.UTF8.GetString(memStream.ToArray)

    End Function

End Class
