Imports System.IO

''' <summary>
''' The program's start, run as a user runs it: Syncmaster10.exe under Mono with tidplan.ini beside it.
''' </summary>
<TestFixture>
Public Class StartTests

    Private Function RunProgram(dataPath As String) As Integer
        Dim dir As String = TestContext.CurrentContext.TestDirectory
        File.WriteAllText(Path.Combine(dir, "tidplan.ini"), "[Databas]" & vbLf & "Path=" & dataPath & vbLf)
        Dim info As New ProcessStartInfo("mono", "Syncmaster10.exe") With {.WorkingDirectory = dir, .UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve the program's backslash and mixed-case paths on a
        ' case-sensitive file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' Waits at most two minutes. If the process is still running after that, reading
            ' ExitCode throws and the test fails.
            p.WaitForExit(120000)
            Return p.ExitCode
        End Using
    End Function

    <Test>
    Public Sub NoLicenceFileExitsWith5AndCompletesTheIni()
        Dim data As String = TestData.NewDataFolder()
        Assert.That(RunProgram(data), [Is].EqualTo(5))
        StringAssert.Contains("No license file found.", File.ReadAllText(Path.Combine(data, "STATUS", "ERR_SM.TXT")))
        Dim ini As String = File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "tidplan.ini"))
        StringAssert.Contains("[Connection]", ini)
        StringAssert.Contains("ServerName=dbserver.example\SQLEXPRESS", ini)
        StringAssert.Contains("BaseUrl=https://graph.microsoft.com/v1.0", ini)
    End Sub

    <Test>
    Public Sub LicenceWithWrongChecksumExitsWith1()
        Dim data As String = TestData.NewDataFolder()
        ' A licence line whose checksum part does not match the rest, which gives exit code 1.
        File.WriteAllText(Path.Combine(data, "winep6.dat"), "0441424344" & "0000000000" & vbCrLf)
        Assert.That(RunProgram(data), [Is].EqualTo(1))
        StringAssert.Contains("Checksum error in license file.", File.ReadAllText(Path.Combine(data, "STATUS", "ERR_SM.TXT")))
    End Sub

End Class
