''' <summary>
''' CodeSign keeps its state in Shared fields, so these tests share one collection and run one at a
''' time, against the stand-in server that the collection starts.
''' </summary>
<Collection("CodeSign")>
Public Class CodeSignSessionTests
    Implements IDisposable

    ''' <summary>
    ''' Set by xUnit from the collection fixture. Every test in the CodeSign collection shares this
    ''' server. Its Port string is what Init is given.
    ''' </summary>
    Private ReadOnly server As StandInServer
    Private ReadOnly codeSignTool As New CodeSign()
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own temp
    ''' folder. Dispose deletes that folder recursively, so a .sig.bin file from one test can never
    ''' satisfy the File.Exists check of another.
    ''' </summary>
    Private ReadOnly workDir As String = Directory.CreateTempSubdirectory("codesigntest").FullName

    Public Sub New(ByVal server As StandInServer)
        Me.server = server
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(workDir, True)
    End Sub

    ''' <summary>
    ''' Fills the image with random bytes, so no test depends on particular contents. The file is
    ''' written under workDir and its full path is returned.
    ''' </summary>
    Private Function NewImage(ByVal name As String, ByVal length As Integer) As String
        Dim image(length - 1) As Byte
        Random.Shared.NextBytes(image)
        File.WriteAllBytes(Path.Combine(workDir, name), image)
        Return Path.Combine(workDir, name)
    End Function

    ' Joined as Main joins it: Init, AutoCodeSign, Destroy.
    Private Function Sign(ByVal userId As String, ByVal password As String, ByVal bDecrypt As Boolean, ByVal aFile As String, Optional ByVal bFile As String = "") As Integer
        ' Init must succeed before signing. Destroy sits in Finally so the Shared state is reset
        ' even when AutoCodeSign fails or throws, before the next test in the collection runs.
        Assert.Equal(CodeSign.VB_SUCCESS, codeSignTool.Init("localhost", server.Port, "600"))
        Try
            ' The version, name, IP, MAC-like string, email and 99 are the same for every test.
            ' Only the credentials, bDecrypt and the files vary, and the one-image tests leave
            ' bFile empty.
            Return codeSignTool.AutoCodeSign("1.0.0.10.02", userId, codeSignTool.GetSecureStringObject(password), bDecrypt, "tester", "127.0.0.1", "0A0B0C0D0E0F", "codesign.owner@example.com", 99, aFile, bFile, "")
        Finally
            codeSignTool.Destroy()
        End Try
    End Function

    <Fact>
    Public Sub AutoCodeSignSavesTheSignedAAndBImages()
        Dim aFile As String = NewImage("a.bin", 300)
        Dim bFile As String = NewImage("b.bin", 200)

        Assert.Equal(CodeSign.VB_SUCCESS, Sign(StandInServer.UserId, StandInServer.Password, False, aFile, bFile))

        For Each source As String In {aFile, bFile}
            Dim uploaded As Byte() = File.ReadAllBytes(source)
            Dim signed As Byte() = File.ReadAllBytes(source & ".sig.bin")
            ' The uploaded image, flagged in byte 21, followed by the stand-in's 64-byte P-256 signature.
            uploaded(21) = 1
            ' Bytes 44-47 of the two files differ because a CRC is stamped there both before the
            ' upload and after signing. Copying them over leaves only the rest of the image to
            ' compare.
            Array.Copy(signed, 44, uploaded, 44, 4)
            ' For example, the 300-byte a.bin must come back as a 364-byte a.bin.sig.bin.
            Assert.Equal(uploaded.Length + 64, signed.Length)
            Assert.Equal(uploaded, signed.Take(uploaded.Length))
            ' The signed image keeps its CRC in bytes 44-47, most significant byte first.
            Dim unstamped As Byte() = CType(signed.Clone(), Byte())
            unstamped(21) = 0
            Array.Clear(unstamped, 44, 4)
            Assert.Equal(Crc32.ComputeChecksum(unstamped), BitConverter.ToUInt32(signed.Skip(44).Take(4).Reverse().ToArray(), 0))
        Next
    End Sub

    <Theory>
    <InlineData(StandInServer.UserId, "wrong-password", 300, CodeSign.VB_USER_PWD_IS_INVALID)>
    <InlineData("nobody", StandInServer.Password, 300, CodeSign.VB_USER_ID_IS_INVALID)>
    <InlineData(StandInServer.UserId, StandInServer.Password, 10, CodeSign.VB_RUN_EXCEPTION_FAILED)>
    Public Sub AutoCodeSignReportsRefusalsAndShortImages(ByVal userId As String, ByVal password As String, ByVal length As Integer, ByVal expected As Integer)
        Dim aFile As String = NewImage("a.bin", length)
        Assert.Equal(expected, Sign(userId, password, False, aFile))
        ' None of the refusals may leave a signed file behind.
        Assert.False(File.Exists(aFile & ".sig.bin"))
    End Sub

    <Fact>
    Public Sub AutoCodeSignAcceptsAnAESEncryptedPassword()
        Assert.Equal(CodeSign.VB_SUCCESS, Sign(StandInServer.UserId, RuleTests.EncryptPassword(StandInServer.Password), True, NewImage("a.bin", 100)))
    End Sub

    <Theory>
    <InlineData(StandInServer.Password, CodeSign.VB_SUCCESS)>
    <InlineData("wrong-password", CodeSign.VB_LOGIN_FAILED)>
    Public Sub AutoLoginChecksTheCredentials(ByVal password As String, ByVal expected As Integer)
        Assert.Equal(CodeSign.VB_SUCCESS, codeSignTool.Init("localhost", server.Port, "600"))
        Try
            ' A wrong password is expected to give VB_LOGIN_FAILED here, whereas AutoCodeSign
            ' gives VB_USER_PWD_IS_INVALID for the same password.
            Assert.Equal(expected, codeSignTool.AutoLogin(StandInServer.UserId, codeSignTool.GetSecureStringObject(password), False, "tester", "127.0.0.1", "0A0B0C0D0E0F"))
        Finally
            codeSignTool.Destroy()
        End Try
    End Sub

    <Theory>
    <InlineData("", "8443", "600")>
    <InlineData("localhost", "", "600")>
    <InlineData("localhost", "8443", "0")>
    Public Sub InitRejectsAnEmptyServerOrPortAndANonPositiveTimeout(ByVal serverIP As String, ByVal port As String, ByVal timeout As String)
        ' Each row leaves exactly one argument bad: an empty server, an empty port, or a timeout
        ' of "0".
        Assert.Equal(CodeSign.VB_ARGU_INVALID, codeSignTool.Init(serverIP, port, timeout))
    End Sub

    <Fact>
    Public Sub AfterDestroyAutoLoginAndAutoCodeSignAreRefused()
        Assert.Equal(CodeSign.VB_SUCCESS, codeSignTool.Init("localhost", server.Port, "600"))
        ' Destroy returns success after Init. The Shared state it leaves refuses both login and
        ' signing until the next Init, which is why Sign calls Init every time.
        Assert.Equal(CodeSign.VB_SUCCESS, codeSignTool.Destroy())
        Dim password As Security.SecureString = codeSignTool.GetSecureStringObject(StandInServer.Password)
        Assert.Equal(CodeSign.VB_STATE_INVALID, codeSignTool.AutoLogin(StandInServer.UserId, password, False, "tester", "127.0.0.1", "0A0B0C0D0E0F"))
        Assert.Equal(CodeSign.VB_STATE_INVALID, codeSignTool.AutoCodeSign("1.0.0.10.02", StandInServer.UserId, password, False, "tester", "127.0.0.1", "0A0B0C0D0E0F", "codesign.owner@example.com", 99, NewImage("a.bin", 100), "", ""))
    End Sub
End Class
