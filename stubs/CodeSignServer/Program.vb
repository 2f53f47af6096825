' Stand-in for the company's code-signing server, which can't be had here. It serves the three
' calls CodeSign makes over HTTPS on localhost only, with a self-signed certificate it makes at
' start, and signs images for real with an ECDSA key it makes at start.
'
' CodeSignServer --cert FILE.pem [--port 8443] [--host NAME]... --user ID:PASSWORD [--user ...]
Module Program

    ReadOnly Accounts As New Dictionary(Of String, String)
    ReadOnly SignedFiles As New ConcurrentDictionary(Of String, Byte())
    ReadOnly SigningKey As ECDsa = ECDsa.Create(ECCurve.NamedCurves.nistP256)

    Sub Main(ByVal args As String())
        Dim port As Integer = 8443
        Dim certPath As String = ""
        Dim names As New SubjectAlternativeNameBuilder()
        names.AddDnsName("localhost")

        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--cert" : certPath = args(i + 1)
                Case "--host" : names.AddDnsName(args(i + 1))
                Case "--user"
                    Dim account As String() = args(i + 1).Split(":"c, 2)
                    Accounts(account(0)) = account(1)
            End Select
        Next
        If certPath = "" Or Accounts.Count = 0 Then
            Console.WriteLine("CodeSignServer --cert FILE.pem [--port 8443] [--host NAME]... --user ID:PASSWORD [--user ...]")
            Environment.Exit(1)
        End If

        Dim certRequest As New CertificateRequest("CN=localhost", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        certRequest.CertificateExtensions.Add(names.Build())
        Dim cert As X509Certificate2 = certRequest.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1))
        IO.File.WriteAllText(certPath, cert.ExportCertificatePem())

        Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder()
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        builder.WebHost.ConfigureKestrel(Sub(options) options.ListenLocalhost(port, Sub(listen) listen.UseHttps(cert)))
        Dim app As WebApplication = builder.Build()
        app.Run(AddressOf HandleRequest)
        app.Start()
        Console.WriteLine("CodeSignServer listening on https://localhost:" & port)
        app.WaitForShutdown()
    End Sub

    Async Function HandleRequest(ByVal context As HttpContext) As Task
        Dim path As String = context.Request.Path.Value
        If context.Request.Method = "GET" And path.StartsWith("/codesign/data/") Then
            Dim signed As Byte() = Nothing
            If SignedFiles.TryGetValue(path.Substring("/codesign/data/".Length), signed) Then
                Await context.Response.Body.WriteAsync(signed)
            Else
                context.Response.StatusCode = 404
            End If
            Return
        End If
        If context.Request.Method <> "POST" Or Not context.Request.HasFormContentType Then
            context.Response.StatusCode = 404
            Return
        End If

        Dim form As IFormCollection = Await context.Request.ReadFormAsync()
        Dim password As String = Nothing
        Dim reply As String
        If Not Accounts.TryGetValue(form("user_id").ToString(), password) Then
            reply = "User ID is invalid"
        ElseIf password <> form("user_password").ToString() Then
            reply = "User Password is invalid"
        ElseIf path = "/codesign/UserAuthForDll" Then
            context.Response.Cookies.Append("CodeSignSession", Guid.NewGuid().ToString("N"))
            reply = "User Authentication Success"
        ElseIf path = "/codesign/CodeSignForDll3" And form.Files("data") IsNot Nothing Then
            reply = SignUpload(form.Files("data"))
        Else
            context.Response.StatusCode = 404
            Return
        End If
        Await context.Response.WriteAsync(reply & vbCrLf)
    End Function

    ' Checks the CRC that the client stamps into bytes 44-47 (least significant byte first, computed
    ' with those bytes zero), appends an ECDSA signature of the image, and stamps the signed image's
    ' CRC (computed with byte 21 and bytes 44-47 zero) into 44-47 most significant byte first.
    Function SignUpload(ByVal upload As IFormFile) As String
        Dim image(CInt(upload.Length) - 1) As Byte
        Using stream As IO.Stream = upload.OpenReadStream()
            stream.ReadExactly(image, 0, image.Length)
        End Using
        If image.Length < 48 Then
            Return "code sign fail"
        End If

        Dim stamped As UInteger = BitConverter.ToUInt32(image, 44)
        Array.Clear(image, 44, 4)
        If Crc32.ComputeChecksum(image) <> stamped Then
            Return "Compare checksum fail"
        End If
        BitConverter.GetBytes(stamped).CopyTo(image, 44)

        Dim signature As Byte() = SigningKey.SignData(image, HashAlgorithmName.SHA256)
        Dim signed As Byte() = image.Concat(signature).ToArray()
        Dim forCheck As Byte() = CType(signed.Clone(), Byte())
        forCheck(21) = 0
        Array.Clear(forCheck, 44, 4)
        Dim crc As UInteger = Crc32.ComputeChecksum(forCheck)
        signed(44) = CByte(crc >> 24)
        signed(45) = CByte((crc >> 16) And &HFF)
        signed(46) = CByte((crc >> 8) And &HFF)
        signed(47) = CByte(crc And &HFF)

        SignedFiles(upload.FileName & ".sig.bin") = signed
        Return "Code Signing Success"
    End Function

End Module
