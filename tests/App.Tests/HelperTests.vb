Namespace RalmeLix.Tests

''' <summary>The elevated helper: App.exe /install and /uninstall, which write a result file.</summary>
Public Class HelperTests

    ''' <summary>Runs App.exe as the dashboard starts its helper; returns the exit code.</summary>
    Private Shared Function RunHelper(ParamArray arguments As String()) As Integer
        Dim startInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe") & """ " &
                                              String.Join(" ", arguments.Select(Function(argument) """" & argument & """"))) With {.UseShellExecute = False}
        Using helper = Process.Start(startInfo)
            helper.WaitForExit()
            Return helper.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub HelperWritesErrorAndExitCodeForAScriptPackageAnUnknownCommandAndNoResultFile()
        Using home As New TestHome()
            Dim install = home.Folder("install")
            Dim result = Path.Combine(home.Root, "result.txt")
            Dim zip = Make.Zip(Path.Combine(home.Root, "Tags_1.0.0.zip"), "Tags/" & PackageInstaller.ManifestName, "Type=EplanScript" & vbLf & "Program=Tags" & vbLf & "Script=Tags.vb", "Tags/Tags.vb", "'")
            Assert.Equal(1, RunHelper("/install", zip, install, result))
            Assert.Equal({"ERROR", "Tags_1.0.0.zip contains an EPLAN script; scripts are installed per user from the dashboard window."}, File.ReadAllLines(result))

            Assert.Equal(1, PackageInstaller.RunCommand("/repair", zip, install, result))
            Assert.Equal({"ERROR", "Unknown command: /repair"}, File.ReadAllLines(result))

            Assert.Equal(2, PackageInstaller.RunCommand("/repair", zip, install, Path.Combine(home.Root, "missing", "result.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub HelperUninstallsAProgramWithItsPreviousVersionButNoScript()
        Using home As New TestHome()
            Dim install = home.Folder("install")
            Dim program = Make.InstalledProgram(install, "Beta", "2.0")
            Dim previous = home.Folder("install", "_Previous", "Beta_1.0_20260101-000000")
            Dim other = home.Folder("install", "_Previous", "Gamma_1.0_20260101-000000")
            Dim result = Path.Combine(home.Root, "result.txt")
            Assert.Equal(0, RunHelper("/uninstall", program, install, result))
            Assert.Equal({"OK", "Removed: " & program}, File.ReadAllLines(result))
            Assert.False(Directory.Exists(program))
            Assert.False(Directory.Exists(previous))
            Assert.True(Directory.Exists(other))
            Assert.False(Directory.Exists(Path.Combine(install, "_Staging")))

            Dim script = home.Folder("install", "Tags")
            File.WriteAllText(Path.Combine(script, PackageInstaller.ManifestName), "Type=EplanScript" & vbLf & "Program=Tags")
            Assert.Equal(1, RunHelper("/uninstall", script, install, result))
            Assert.StartsWith("EPLAN scripts are removed per user from the dashboard window", File.ReadAllLines(result)(1))
            Assert.True(File.Exists(Path.Combine(script, PackageInstaller.ManifestName)))
        End Using
    End Sub

End Class

End Namespace
