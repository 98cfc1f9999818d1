Namespace RalmeLix.Tests

''' <summary>The dialogs: Add shortcut, Settings and Machine &amp; Loader, driven through their controls.</summary>
Public Class DialogTests

    <Fact>
    Public Sub AddShortcutRefusesAMissingFileAndMakesProgramAndWebLinks()
        Using home As New TestHome()
            Dim shortcuts = home.Folder("shortcuts")
            Dim program = Make.Executable(Path.Combine(home.Root, "tools", "Draw.exe"))
            Dim created As String = Nothing
            Dim seen = Ui.Answer(Sub() created = AddShortcutDialog.Open(Nothing, shortcuts, shortcuts, ShortcutKind.FileOrProgram),
                Sub(dialog)
                    Dim boxes = Ui.All(Of TextBox)(dialog)
                    boxes(0).Text = Path.Combine(home.Root, "missing.exe")
                    Ui.Click(dialog, "Add")
                    boxes(0).Text = program
                    boxes(1).Text = "/fast"
                    Ui.All(Of ComboBox)(dialog)(1).Text = "Tools"
                    Ui.Click(dialog, "Add")
                End Sub, Ui.Press("OK"))
            Assert.Contains("The file does not exist: " & Path.Combine(home.Root, "missing.exe"), seen(1))
            Assert.Equal(Path.Combine(shortcuts, "Tools", "Draw.lnk"), created)
            Assert.Equal(program, ShortcutFiles.GetLinkTarget(created))
            Assert.Equal("/fast", CStr(CreateObject("WScript.Shell").CreateShortcut(created).Arguments))

            Ui.Answer(Sub() created = AddShortcutDialog.Open(Nothing, shortcuts, shortcuts, ShortcutKind.WebLink),
                Sub(dialog)
                    Ui.All(Of TextBox)(dialog)(0).Text = "www.example.com/docs"
                    Ui.Click(dialog, "Add")
                End Sub)
            Assert.Equal(Path.Combine(shortcuts, "example.com.url"), created)
            Assert.Equal("https://www.example.com/docs", ShortcutFiles.GetUrl(created))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreCheckedAndSavedAndTheStartMenuLinkComesAndGoes()
        Using home As New TestHome()
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                Dim seen = Ui.Answer(Sub() Ui.Click(form, "Settings..."),
                    Sub(dialog)
                        Dim boxes = Ui.All(Of TextBox)(dialog)
                        boxes(4).Text = "Acme & Co"
                        boxes(5).Text = "not a mail"
                        Ui.Click(dialog, "Save")
                        boxes(5).Text = "licenses@acme.example"
                        Ui.All(Of CheckBox)(dialog).First(Function(check) check.Text.StartsWith("Start menu")).Checked = True
                        Ui.Click(dialog, "Save")
                    End Sub, Ui.Press("OK"))
                Assert.Contains("'License requests to' must be one mail address", seen(1))
                Assert.Equal("Acme & Co Dashboard", form.Text)
            End Using
            Dim saved = DashboardSettings.Load()
            Assert.Equal({"Acme & Co", "licenses@acme.example"}, {saved.CompanyName, saved.LicenseMailTo})
            Assert.True(saved.AppShortcutsCreated)
            Dim link = Path.Combine(home.Root, "links", "Start Menu", "ZenviNor", "RalmeLix.lnk")
            Assert.Equal(link, AppShortcuts.GetStartMenuLink())
            Assert.Equal(Application.ExecutablePath, ShortcutFiles.GetLinkTarget(link))

            AppShortcuts.SetLink(link, False, Application.ExecutablePath)
            Assert.False(Directory.Exists(Path.GetDirectoryName(link)))
        End Using
    End Sub

    <Fact>
    Public Sub MachineAndLoaderShowsTheIdentityAndTheLoaderScript()
        Dim loader = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicensedLoader.vb")
        Using home As New TestHome()
            Dim settings = home.SaveSettings()
            settings.CompanyName = "Acme"
            Using dialog = MachineLoaderDialog.Create(settings)
                dialog.Show()
                Dim boxes = Ui.All(Of TextBox)(dialog)
                Assert.Matches("\A[0-9A-F]{32}\z", boxes(0).Text)
                Assert.Equal(MachineInfo.GetMachineId(), boxes(0).Text)
                Assert.Equal("Not found next to the Dashboard: " & loader, boxes(1).Text)
                Assert.False(Ui.All(Of Button)(dialog).Single(Function(button) button.Text = "Copy path").Enabled)
                Assert.False(Ui.All(Of Button)(dialog).Single(Function(button) button.Text = "Open Loader folder").Enabled)

                Ui.Answer(Sub() Ui.Click(dialog, "Copy"), Ui.Press("OK"))
                Assert.Equal(String.Join(Environment.NewLine, MachineInfo.GetInfoLines(settings)), Clipboard.GetText())
                Assert.StartsWith("Company: Acme" & Environment.NewLine & "Windows user: " & MachineInfo.GetWindowsUser(), Clipboard.GetText())
            End Using
            Try
                File.WriteAllText(loader, "' ZenviNor Licensed Loader" & vbLf & "' Version: 2.3.1 (2026)" & vbLf)
                Using dialog = MachineLoaderDialog.Create(settings)
                    dialog.Show()
                    Assert.Contains("Script (2.3.1)", Ui.All(Of Label)(dialog).Select(Function(label) label.Text))
                    Assert.Equal(loader, Ui.All(Of TextBox)(dialog)(1).Text)
                    Assert.True(Ui.All(Of Button)(dialog).Single(Function(button) button.Text = "Open Loader folder").Enabled)
                End Using
            Finally
                File.Delete(loader)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LoaderVersionIsTheFirstNumberAfterTheWordVersion()
        Using home As New TestHome()
            Dim script = Path.Combine(home.Root, "LicensedLoader.vb")
            File.WriteAllText(script, "' Built 2026.1" & vbLf & "Const LoaderVersion = 3" & vbLf & "' Version 1.4.2, see 2.0.0" & vbLf)
            Assert.Equal("1.4.2", MachineInfo.ReadLoaderVersion(script))
            File.WriteAllText(script, "' no number here" & vbLf)
            Assert.Equal(String.Empty, MachineInfo.ReadLoaderVersion(script))
            Assert.Equal(String.Empty, MachineInfo.ReadLoaderVersion(Path.Combine(home.Root, "missing.vb")))
        End Using
    End Sub

    <Fact>
    Public Sub MailUriCarriesToCcSubjectAndAnEscapedBody()
        Dim settings As New DashboardSettings With {.CompanyName = "Smith & Sons", .LicenseMailTo = "licenses@acme.example"}
        Dim mail = MachineInfo.BuildMailUri(settings)
        Assert.StartsWith("mailto:", mail)
        ' Each part is escaped, so ? and & split the URI only where the URI itself puts them.
        Dim parts = mail.Split("?"c)(1).Split("&"c).ToDictionary(Function(part) part.Split("="c)(0), Function(part) Uri.UnescapeDataString(part.Split("="c)(1)))
        Assert.Equal("licenses@acme.example", Uri.UnescapeDataString(mail.Substring(7).Split("?"c)(0)))
        Assert.Equal(DashboardSettings.LicenseMailCc, parts("cc"))
        Assert.Contains("Smith & Sons", parts("subject"))
        Assert.Equal(String.Join(vbCrLf, MachineInfo.GetInfoLines(settings)), parts("body"))
        Assert.StartsWith("Company: Smith & Sons" & vbCrLf, parts("body"))
    End Sub

End Class

End Namespace
