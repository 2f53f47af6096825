''' <summary>Runs the built program as its users do.</summary>
Public Class ProgramTests

    ''' <summary>
    ''' Runs the built CodeSignTest.dll through dotnet, with the given arguments after the DLL path.
    ''' Standard output is read to the end before WaitForExit, so a full pipe cannot stall the
    ''' child.
    ''' </summary>
    Private Shared Function RunProgram(ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Dim start As New ProcessStartInfo("dotnet", args.Prepend(Path.Combine(AppContext.BaseDirectory, "CodeSignTest.dll"))) With {.RedirectStandardOutput = True}
        Using program As Process = Process.Start(start)
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return (program.ExitCode, output)
        End Using
    End Function

    <Fact>
    Public Sub FewerThanThreeArgumentsPrintsUsageAndExitsMinusOne()
        Dim result = RunProgram("id", "password")
        ' The program's -1 reads back as 255 where exit codes are 8 bits, as on Linux.
        Assert.Equal(255, result.ExitCode)
        Assert.Contains("Command Argument is invalid.", result.Output)
    End Sub

    <Fact>
    Public Sub MissingAFileExitsMinusEleven()
        Dim result = RunProgram("id", "password", Path.Combine(Path.GetTempPath(), "no-such-image.bin"))
        ' Likewise, -11 reads back as 245.
        Assert.Equal(245, result.ExitCode)
        Assert.Contains("A Bin not exist.", result.Output)
    End Sub
End Class
