Namespace RalmeLix.Tests

''' <summary>The rules of Dashboard.ini, the folder lists, the fold keys and Start with Windows.</summary>
Public Class SettingsTests

    <Fact>
    Public Sub SettingsSurviveSaveAndLoad()
        Using home As New TestHome()
            Dim saved As New DashboardSettings With {
                .ShortcutsFolder = "/s", .ProgramFolders = "/p1;/p2", .EplanFolders = "/e", .InstallFolder = "/i", .CompanyName = " Acme ",
                .LicenseMailTo = "l@acme.example", .ShowPrograms = False, .ShowEplan = False, .AlwaysOnTop = True, .SingleClickStart = True,
                .CollapsedGroups = "group:EPLAN", .WindowBounds = "1,2,3,4", .AppShortcutsCreated = True}
            saved.Save()
            Dim loaded = DashboardSettings.Load()
            ' Every writable, non-indexed instance property is compared by reflection, so a newly
            ' added setting is covered without editing this test; only CompanyName is expected
            ' back trimmed, " Acme " becoming "Acme".
            For Each setting In GetType(DashboardSettings).GetProperties().Where(Function(candidate) candidate.CanWrite AndAlso candidate.GetIndexParameters().Length = 0 AndAlso Not candidate.GetSetMethod().IsStatic)
                Assert.Equal(If(setting.Name = "CompanyName", "Acme", setting.GetValue(saved)), setting.GetValue(loaded))
            Next
            ' The window title is built from the loaded company name: "Acme" gives "Acme
            ' Dashboard".
            Assert.Equal("Acme Dashboard", loaded.GetWindowTitle())
        End Using
    End Sub

    <Fact>
    Public Sub LoadSkipsCommentsAndUnknownKeysAndFallsBackOnBadValues()
        Using home As New TestHome()
            Directory.CreateDirectory(DashboardSettings.GetSettingsFolder())
            ' The comment line and "Unknown=1" are ignored, the key is matched without regard to
            ' case, and only the first '=' splits, so the value keeps "Acme=Co"; "=x" has no key
            ' and is ignored.
            File.WriteAllLines(DashboardSettings.GetSettingsFile(), {
                "; CompanyName=Commented", "companyname = Acme=Co", "Unknown=1", "ShowEplan=maybe", "AlwaysOnTop=yes", "=x", "LicenseMailTo=" & DashboardSettings.LicenseMailCc.ToUpperInvariant()})
            Dim loaded = DashboardSettings.Load()
            Assert.Equal("Acme=Co", loaded.CompanyName)
            ' "maybe" is not a boolean, so ShowEplan keeps its default, True.
            Assert.True(loaded.ShowEplan)
            ' "yes" is not accepted either, so AlwaysOnTop stays False.
            Assert.False(loaded.AlwaysOnTop)
            ' The copy address never becomes the recipient; nor does an empty one.
            Assert.Equal(DashboardSettings.DefaultLicenseMailTo, loaded.LicenseMailTo)
            File.WriteAllLines(DashboardSettings.GetSettingsFile(), {"LicenseMailTo="})
            Assert.Equal(DashboardSettings.DefaultLicenseMailTo, DashboardSettings.Load().LicenseMailTo)
            File.WriteAllLines(DashboardSettings.GetSettingsFile(), {"LicenseMailTo=licenses@acme.example"})
            Assert.Equal("licenses@acme.example", DashboardSettings.Load().LicenseMailTo)
        End Using
    End Sub

    <Fact>
    Public Sub FolderListsAreTrimmedExpandedAndDeduplicated()
        Environment.SetEnvironmentVariable("RALMELIX_TEST_FOLDER", "/data/links")
        ' Tracing the input: " /a " is trimmed, the empty entry is dropped, "/A" repeats "/a"
        ' without regard to case so the first spelling stays, the variable expands to
        ' "/data/links", and "/DATA/LINKS" is then a repeat.
        Assert.Equal({"/a", "/b", "/data/links"}, DashboardSettings.SplitFolders(" /a ; ;/A;/b;%RALMELIX_TEST_FOLDER%;/DATA/LINKS"))
        Assert.Empty(DashboardSettings.SplitFolders(Nothing))
    End Sub

    <Fact>
    Public Sub FoldKeysAreKeptSortedWithoutRegardToCase()
        Dim settings As New DashboardSettings
        settings.SetCollapsed("b", True)
        settings.SetCollapsed("A", True)
        settings.SetCollapsed("c", True)
        ' Clearing "C" removes the key stored as "c", since keys are compared without case.
        settings.SetCollapsed("C", False)
        ' Keys are sorted without regard to case and joined with "|", so "A" comes before "b".
        Assert.Equal("A|b", settings.CollapsedGroups)
        Assert.True(settings.IsCollapsed("B"))
    End Sub

    <Fact>
    Public Sub StartWithWindowsIsAQuotedRunValue()
        ' TestHome points RALMELIX_RUNKEY at a key of its own, so the Run value written here
        ' belongs to this test.
        Using home As New TestHome()
            Assert.False(DashboardSettings.StartWithWindows)
            DashboardSettings.SetStartWithWindows(True, "/opt/Ralme Lix/App.exe")
            ' The path has a space and is stored quoted, but it is read back without the quotes.
            Assert.Equal("/opt/Ralme Lix/App.exe", DashboardSettings.GetStartWithWindowsTarget())
            Assert.True(DashboardSettings.StartWithWindows)
            DashboardSettings.SetStartWithWindows(False, "/opt/Ralme Lix/App.exe")
            Assert.Equal(String.Empty, DashboardSettings.GetStartWithWindowsTarget())
            ' Disabling again when no value is left must not throw.
            DashboardSettings.SetStartWithWindows(False, "/opt/Ralme Lix/App.exe")
            Assert.False(DashboardSettings.StartWithWindows)
        End Using
    End Sub

End Class

End Namespace
