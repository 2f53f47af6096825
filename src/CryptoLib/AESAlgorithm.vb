' Exposes decryption to COM callers by passing the Base64 input to a new Decryptor on each call.
Namespace CryptoLib
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class AESAlgorithm
    Function Decrypt(ByVal strPassword As String) As String
        Dim objDecryptor As Decryptor = New Decryptor

        Return objDecryptor.Decrypt(strPassword)
    End Function

End Class
End Namespace
