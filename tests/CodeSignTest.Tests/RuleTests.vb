Public Class RuleTests

    ''' <summary>Encrypts a password with the key and IV that Decryptor holds, as bDecrypt expects.</summary>
    Public Shared Function EncryptPassword(ByVal password As String) As String
        Using aes As Aes = Aes.Create()
            ' Key and IV are the UTF-8 bytes of 16-character strings, so this is 128-bit AES with
            ' Aes.Create's default CBC mode and PKCS7 padding.
            Dim encryptor As ICryptoTransform = aes.CreateEncryptor(Text.Encoding.UTF8.GetBytes("YOUR_AES_KEY_16B"), Text.Encoding.UTF8.GetBytes("YOUR_AES_IV_16BY"))
            Dim plain As Byte() = Text.Encoding.UTF8.GetBytes(password)
            Return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length))
        End Using
    End Function

    <Fact>
    Public Sub Crc32GivesTheStandardCheckValue()
        ' Matching CBF43926 for "123456789" fixes the polynomial, initial value and final XOR that
        ' the server's checksum comparison depends on.
        Assert.Equal(&HCBF43926UI, Crc32.ComputeChecksum(Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Theory>
    <InlineData("Code Signing Success", CodeSign.VB_SUCCESS)>
    <InlineData("Compare checksum fail", CodeSign.VB_SERVER_CMP_CHECKSUM_FAILED)>
    <InlineData("User Password is invalid", CodeSign.VB_USER_PWD_IS_INVALID)>
    <InlineData("User ID is invalid", CodeSign.VB_USER_ID_IS_INVALID)>
    <InlineData("User Authentication Fail", CodeSign.VB_USER_AUTH_FAIL)>
    <InlineData("code sign fail", CodeSign.VB_CODE_SIGN_FAILED)>
    <InlineData("User ID is invalid" & vbCrLf & "Code Signing Success", CodeSign.VB_SUCCESS)>
    <InlineData("Service Unavailable", CodeSign.VB_OTHERS_FAILED)>
    Public Sub CheckErrorCodeMapsTheServersPhrases(ByVal reply As String, ByVal expected As Integer)
        Assert.Equal(expected, New CodeSign().CheckErrorCode(reply))
    End Sub

    <Theory>
    <InlineData("192.168.1.20", 1)>
    <InlineData("172.25.3.4", 2)>
    <InlineData("172.18.3.4", 3)>
    <InlineData("172.28.3.4", 4)>
    <InlineData("10.86.3.4", 5)>
    <InlineData("8.8.8.8", 99)>
    <InlineData("10.1.3.4", -1)>
    Public Sub IsPrivateIPGivesTheSiteOfAnAddress(ByVal address As String, ByVal site As Integer)
        Assert.Equal(site, Module1.IsPrivateIP(address))
    End Sub

    <Fact>
    Public Sub AESAlgorithmDecryptOpensAnEncryptedPassword()
        ' The non-ASCII ä checks that the UTF-8 encoding round-trips through encryption and
        ' decryption.
        Assert.Equal("s3cret-Pässword", New CryptoLib.AESAlgorithm().Decrypt(EncryptPassword("s3cret-Pässword")))
    End Sub
End Class
