''' <summary>
''' Starts stubs/CodeSignServer on a free localhost port for the tests of the CodeSign collection,
''' writing its certificate to SSL_CERT_FILE (set by test.runsettings), and stops it afterwards.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Public Const UserId As String = "tester"
    ' With characters that a form body must encode.
    Public Const Password As String = "tester&pass+word=100%"
    Public ReadOnly Port As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString()
        listener.Stop()

        server = Process.Start(New ProcessStartInfo("dotnet", {Path.Combine(AppContext.BaseDirectory, "CodeSignServer.dll"),
            "--cert", Environment.GetEnvironmentVariable("SSL_CERT_FILE"), "--port", Port, "--user", UserId & ":" & Password}) With {.RedirectStandardOutput = True})
        Dim line As String = server.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.StartsWith("CodeSignServer listening") Then
            Throw New InvalidOperationException("the stand-in server did not start: " & line)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
    End Sub
End Class

<CollectionDefinition("CodeSign")>
Public Class CodeSignCollection
    Implements ICollectionFixture(Of StandInServer)
End Class
