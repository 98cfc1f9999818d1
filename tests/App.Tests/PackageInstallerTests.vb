Namespace RalmeLix.Tests

''' <summary>The rules of the package installer: analysis, module zips, activations and its small readers.</summary>
Public Class PackageInstallerTests

    Private Shared Function Analyze(ByVal home As TestHome, ByVal zipName As String, ParamArray entries As String()) As List(Of PackageInstaller.PackageInfo)
        Return PackageInstaller.Analyze(Make.Zip(Path.Combine(home.Root, zipName), entries), home.Folder("install"), home.Folder("scripts"))
    End Function

    <Fact>
    Public Sub AnalyzeFindsTheProgramRoots()
        Using home As New TestHome()
            ' One program in a common root folder: the folder names it, the zip name gives the version.
            Dim rooted = Analyze(home, "Tool_v1.2.3.zip", "Tool/Tool.exe", "x", "Tool/lib/helper.dll", "x").Single()
            Assert.Equal({"Tool", "1.2.3", "Tool.exe", "Tool/"}, {rooted.Program, rooted.Version, rooted.Exe, rooted.ZipPrefix})
            Assert.Equal(Path.Combine(home.Root, "install", "Tool"), rooted.TargetFolder)
            Assert.Equal(String.Empty, rooted.InstalledVersion)

            ' One folder per program; an exe deeper down is no root.
            Assert.Equal({"A", "B"}, Analyze(home, "Suite.zip", "A/a.exe", "x", "B/b.exe", "x", "B/bin/c.exe", "x").Select(Function(package) package.Program))

            ' With manifests, every folder holding one is a root and its values win.
            Dim manifest = Analyze(home, "Kit.zip", "X/" & PackageInstaller.ManifestName, "Program=Xeno" & vbLf & "Version=4.0" & vbLf & "Exe=bin\run.exe",
                                   "X/bin/run.exe", "x", "Y/y.exe", "x").Single()
            Assert.Equal({"Xeno", "4.0", "bin\run.exe"}, {manifest.Program, manifest.Version, manifest.Exe})
        End Using
    End Sub

    <Fact>
    Public Sub AnalyzeChoosesTheExeByNameElseTheLargestAndReadsTheInstalledVersion()
        Using home As New TestHome()
            Dim named = Analyze(home, "E-Projekt.zip", PackageInstaller.ManifestName, "Program=E-Projekt", "Setup.exe", New String("x"c, 500), "E_Projekt.exe", "x").Single()
            Assert.Equal("E_Projekt.exe", named.Exe)
            Assert.Equal("0.0.0", named.Version)
            Dim largest = Analyze(home, "Other.zip", "small.exe", "x", "large.exe", New String("x"c, 500)).Single()
            Assert.Equal({"Other", "large.exe"}, {largest.Program, largest.Exe})

            File.WriteAllText(Path.Combine(home.Folder("install", "Other"), PackageInstaller.ManifestName), "Version=0.9")
            home.Folder("install", "E-Projekt")
            Dim again = Function(zipName As String) PackageInstaller.Analyze(Path.Combine(home.Root, zipName), home.Folder("install")).Single().InstalledVersion
            Assert.Equal({"0.9", "unknown"}, {again("Other.zip"), again("E-Projekt.zip")})
        End Using
    End Sub

    <Fact>
    Public Sub AnalyzeRefusesEmptyZipsZipsWithoutExeAMissingExeAndTheSameProgramTwice()
        Using home As New TestHome()
            Assert.Contains("The zip is empty", Assert.Throws(Of InvalidOperationException)(Function() Analyze(home, "Empty.zip", "Folder/", "")).Message)
            Assert.Contains("No ZenviNor program (.exe) found", Assert.Throws(Of InvalidOperationException)(Function() Analyze(home, "Docs.zip", "readme.txt", "x")).Message)
            Assert.Contains("named in zenvinor-package.ini is not in the package", Assert.Throws(Of InvalidOperationException)(
                Function() Analyze(home, "Gone.zip", PackageInstaller.ManifestName, "Exe=gone.exe", "here.exe", "x")).Message)
            Assert.Contains("the same program more than once: Twin", Assert.Throws(Of InvalidOperationException)(
                Function() Analyze(home, "Twins.zip", "A/" & PackageInstaller.ManifestName, "Program=Twin", "A/a.exe", "x",
                                   "B/" & PackageInstaller.ManifestName, "Program=twin", "B/b.exe", "x")).Message)
        End Using
    End Sub

    <Fact>
    Public Sub AnalyzeReadsScriptPackagesAndRefusesBadOnes()
        Using home As New TestHome()
            Dim script = Analyze(home, "Tags_2.1.zip", PackageInstaller.ManifestName, "Type=EplanScript" & vbLf & "Program=Quick Tags" & vbLf & "Script=src/Tags.vb",
                                 "src/Tags.vb", "'", "READ ME.txt", "x", "Install.cmd", "x").Single()
            Assert.True(script.IsScript)
            Assert.Equal({"2.1", "src\Tags.vb", Path.Combine(home.Root, "scripts", "Quick Tags")}, {script.Version, script.Script, script.TargetFolder})
            Assert.Equal({"src\Tags.vb"}, script.Files)

            Assert.Contains("has no Program=", Assert.Throws(Of InvalidOperationException)(
                Function() Analyze(home, "NoName.zip", PackageInstaller.ManifestName, "Type=EplanScript" & vbLf & "Script=a.vb", "a.vb", "'")).Message)
            Assert.Contains("names an invalid folder: 'Dashboard'", Assert.Throws(Of InvalidOperationException)(
                Function() Analyze(home, "Bad.zip", PackageInstaller.ManifestName, "Type=EplanScript" & vbLf & "Program=x" & vbLf & "Folder=Dashboard" & vbLf & "Script=a.vb", "a.vb", "'")).Message)
            Assert.Contains("must name the script file", Assert.Throws(Of InvalidOperationException)(
                Function() Analyze(home, "Exe.zip", PackageInstaller.ManifestName, "Type=EplanScript" & vbLf & "Program=x" & vbLf & "Script=a.exe", "a.exe", "x")).Message)
        End Using
    End Sub

    ''' <summary>The message with which ReadModuleZip refuses a zip of these entries; the staging folder goes again.</summary>
    Private Shared Function ModuleZipRefusal(ByVal home As TestHome, ByVal root As String, ByVal entries As String()) As String
        Dim staging As String = Nothing
        Try
            Return Assert.Throws(Of InvalidOperationException)(Function() PackageInstaller.ReadModuleZip(Make.Zip(Path.Combine(home.Root, "m.zip"), entries), root, staging)).Message
        Finally
            PackageInstaller.DeleteStaging(staging, root)
            File.Delete(Path.Combine(home.Root, "m.zip"))
        End Try
    End Function

    <Fact>
    Public Sub ReadModuleZipRefusesFoldersTwoModulesBlacklistsAndAnotherLicencesActivation()
        Using home As New TestHome()
            Dim root = home.Folder("modules")
            Dim kds = Make.SignedModule("Quick Tags", "L-1")
            Dim refusal = Function(entries As String()) ModuleZipRefusal(home, root, entries)
            Assert.Contains("it contains folders (sub/a.kds)", refusal({"sub/a.kds", kds}))
            Assert.Contains("more than one module", refusal({"a.kds", kds, "b.kds", kds}))
            Assert.Contains("contains a blacklist file", refusal({"a.kds", kds, "b.signed", Make.Status("L-1", 1, "", "EplanRevocations")}))
            Assert.Contains("belongs to another license than the module", refusal({"a.kds", kds, "b.signed", Make.Status("L-2", 1, "")}))
            Assert.Contains("unexpected file notes.txt", refusal({"a.kds", kds, "notes.txt", "x"}))
            Assert.Contains("contains no module", refusal({"b.signed", Make.Status("L-1", 1, "")}))
            Assert.False(Directory.Exists(Path.Combine(root, "_Staging")))

            Dim staged As String = Nothing
            Dim info = PackageInstaller.ReadModuleZip(Make.Zip(Path.Combine(home.Root, "ok.zip"), "a.kds", kds, "b.signed", Make.Status("l-1", 4, "2020-01-01T00:00:00Z")), root, staged)
            Assert.Equal({"Quick Tags", "1.2.0", "Acme", "2099-01-01"}, {info.Program, info.Version, info.Licensee, info.Expires})
            Assert.Equal(4, info.Activation.Revision)
            Assert.True(info.Activation.IsExpired)
            Assert.False(info.ActivationMatchesModule)
            PackageInstaller.DeleteStaging(staged, root)
        End Using
    End Sub

    <Fact>
    Public Sub LatestActivationTakesTheHighestRevisionOfTheLicenceAndSkipsTheRest()
        Using home As New TestHome()
            Dim files As New List(Of String)
            For Each content In {Make.Status("L-1", 2, "2099-01-01T00:00:00Z"), Make.Status("l-1", 5, "2099-01-01T00:00:00Z"),
                                 Make.Status("L-1", 5, "2099-01-01T00:00:00Z"), Make.Status("L-2", 9, ""),
                                 Make.Status("L-1", 9, "", "EplanRevocations"), "not a status file"}
                files.Add(Path.Combine(home.Root, files.Count.ToString() & ".signed"))
                File.WriteAllText(files.Last(), content)
            Next
            Dim latest = PackageInstaller.LatestActivation(files, "L-1")
            Assert.Equal(files(1), latest.File)
            Assert.Equal("2099-01-01", latest.ExpiresText)
            Assert.False(latest.IsExpired)
            Assert.Null(PackageInstaller.LatestActivation(files, "L-3"))
        End Using
    End Sub

    <Fact>
    Public Sub ParseIniSafeFolderNameAndTheInstalledVersion()
        Dim values = PackageInstaller.ParseIni("; Program=comment" & vbCrLf & "[Package]" & vbCrLf & " Path = a=b " & vbLf & vbLf & "name=1" & vbCr & "NAME=2" & vbLf & "=orphan")
        Assert.Equal({"Path", "name"}, values.Keys)
        Assert.Equal({"a=b", "2"}, {values("path"), values("Name")})

        Assert.Equal("A_B", PackageInstaller.SafeFolderName("A/B."))
        Assert.Equal("Tool", PackageInstaller.SafeFolderName("__Tool"))
        Assert.Equal("Program", PackageInstaller.SafeFolderName(" _ "))
        Assert.Equal("Program", PackageInstaller.SafeFolderName(Nothing))

        Using home As New TestHome()
            Assert.Equal(String.Empty, PackageInstaller.ReadInstalledVersion(Path.Combine(home.Root, "none")))
            File.WriteAllText(Path.Combine(home.Root, PackageInstaller.ManifestName), "Program=x")
            Assert.Equal("unknown", PackageInstaller.ReadInstalledVersion(home.Root))
        End Using
    End Sub

    <Fact>
    Public Sub InstallStatusFileNeedsItsInstalledModuleAndRefusesBlacklists()
        Using home As New TestHome()
            Dim signed = Path.Combine(home.Root, "a.signed")
            File.WriteAllText(signed, Make.Status("L-7", 1, ""))
            Assert.Contains("No installed module belongs to this activation (License ID L-7)",
                Assert.Throws(Of InvalidOperationException)(Function() PackageInstaller.InstallStatusFile(signed, PackageInstaller.DefaultModuleRoot())).Message)
            File.WriteAllText(signed, Make.Status("L-7", 1, "", "EplanRevocations"))
            Assert.Contains("blacklist file", Assert.Throws(Of InvalidOperationException)(Function() PackageInstaller.InstallStatusFile(signed, PackageInstaller.DefaultModuleRoot())).Message)
            File.WriteAllText(signed, "ZENVINOR-EPLAN-SIGNED-STATUS-V0" & vbLf & "x")
            Assert.Contains("is not a ZenviNor activation or status file", Assert.Throws(Of InvalidOperationException)(Function() PackageInstaller.ReadStatus(signed)).Message)
        End Using
    End Sub

End Class

End Namespace
