Imports System.ComponentModel

Namespace RalmeLix.Tests

''' <summary>The jobs that start in the dashboard window, driven through its own handlers.</summary>
Public Class DashboardTests

    <Fact>
    Public Sub WindowShowsBuiltInGroupsWithTheirEmptyTexts()
        Using home As New TestHome()
            ' SaveSettings without folders leaves programs, EPLAN and shortcuts unset, so each of
            ' the three built-in groups shows a header row of ▼ and its upper-cased title,
            ' followed by a row with its empty text.
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                Dim rows = Ui.Rows(form)
                Assert.Equal("▼  ZENVINOR PROGRAMS", rows(0))
                Assert.StartsWith("No ZenviNor programs yet.", rows(1))
                Assert.Equal("▼  EPLAN", rows(2))
                Assert.StartsWith("No EPLAN installation found", rows(3))
                Assert.Equal("▼  MY SHORTCUTS", rows(4))
                Assert.StartsWith("No shortcuts folder chosen yet.", rows(5))
                Assert.Equal("RalmeLix", form.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ProgramTilesTakeLatestReleaseInstalledPackageAndFolderLinks()
        Using home As New TestHome()
            Dim programs = home.Folder("programs")
            ' Releases 1.9 and 1.10 must resolve to v1.10, so release folders compare as version
            ' numbers; compared as text, 1.9 would win.
            Make.Executable(Path.Combine(programs, "Alpha", "Releases", "1.9", "Alpha.exe"))
            Make.Executable(Path.Combine(programs, "Alpha", "Releases", "1.10", "Alpha.exe"))
            Make.Executable(Path.Combine(programs, "Beta", "Releases", "2.0", "Beta.exe"))
            ' An installed package of the same version as the listed release takes over Beta's
            ' tile, and its detail gains the word installed.
            Make.InstalledProgram(PackageInstaller.DefaultInstallFolder(), "Beta", "2.0")
            ' A program folder without Releases that holds a shortcut still gives a tile, named
            ' after the link and with detail shortcut.
            ShortcutFiles.CreateLink(home.Folder("programs", "Gamma"), "Gamma Tool", Make.Executable(Path.Combine(home.Root, "gamma", "Gamma.exe")))
            home.SaveSettings(programs:=programs)
            Using form = Ui.OpenDashboard()
                Assert.Equal({"Alpha", "Beta", "Gamma Tool"}, Ui.Tiles(form).Select(Function(tile) tile.Item.Title))
                Assert.Equal("v1.10", Ui.Tile(form, "Alpha").Item.Detail)
                Assert.Equal("v2.0 installed", Ui.Tile(form, "Beta").Item.Detail)
                Assert.Equal("shortcut", Ui.Tile(form, "Gamma Tool").Item.Detail)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ScriptsGroupShowsScriptsAndTheActivationOfEachModule()
        Using home As New TestHome()
            Dim script = home.Folder("config", "ZenviNor", "Tags")
            ' A folder under config\ZenviNor whose manifest says Type=EplanScript becomes a script
            ' tile; its Version line shows as v1.0.0 installed.
            File.WriteAllText(Path.Combine(script, "Tags.vb"), "' script")
            File.WriteAllText(Path.Combine(script, PackageInstaller.ManifestName), "Type=EplanScript" & vbLf & "Program=Tags" & vbLf & "Version=1.0.0" & vbLf & "Script=Tags.vb")
            ' Three modules: one whose only activation expired in 2020, one renewed by revision 2
            ' valid until 2099, and one with no activation file at all.
            Make.InstalledModule("Expired Module", "L-1", Make.Status("L-1", 1, "2020-01-01T00:00:00Z"))
            Make.InstalledModule("Renewed Module", "L-2", Make.Status("L-2", 1, "2020-01-01T00:00:00Z"), Make.Status("L-2", 2, "2099-01-01T00:00:00Z"))
            Make.InstalledModule("Bare Module", "L-3")
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                ' The script tile comes before the modules, and the modules follow in title order.
                Assert.Equal({"Tags", "Bare Module", "Expired Module", "Renewed Module"}, Ui.Tiles(form).Select(Function(tile) tile.Item.Title))
                Assert.Equal("v1.0.0 installed", Ui.Tile(form, "Tags").Item.Detail)
                ' A module follows its newest activation revision: revision 1 alone is expired and
                ' warns, while revision 2 makes Renewed Module licensed and is named in its tool
                ' tip.
                Assert.Equal("activation expired", Ui.Tile(form, "Expired Module").Item.Detail)
                Assert.True(Ui.Tile(form, "Expired Module").Item.Warning)
                Assert.Equal("v1.2.0 licensed", Ui.Tile(form, "Renewed Module").Item.Detail)
                Assert.Contains("revision 2", Ui.Tile(form, "Renewed Module").Item.ToolTip)
                ' A module without any activation only explains this in its tool tip and is not
                ' marked as a warning.
                Assert.Contains("No activation file here", Ui.Tile(form, "Bare Module").Item.ToolTip)
                Assert.False(Ui.Tile(form, "Bare Module").Item.Warning)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EplanGridStartsVariantsThroughTheirPlatform()
        Using home As New TestHome()
            Dim eplan = home.Folder("eplan")
            ' Platforms 2.9 and 2024 each get one configured variant, and proD 2025 has
            ' HStudio.exe and no platform of its own.
            Dim platform = Make.Executable(Path.Combine(eplan, "Platform", "2.9", "Bin", "EPLAN.exe"))
            Make.Executable(Path.Combine(eplan, "Platform", "2024", "Bin", "EPLAN.exe"))
            File.WriteAllText(Path.Combine(home.Folder("eplan", "Electric P8", "2.9", "Cfg"), "EPLSET.XML"), "<x/>")
            File.WriteAllText(Path.Combine(home.Folder("eplan", "Pro Panel", "2024", "Cfg"), "EPLSET.XML"), "<x/>")
            Make.Executable(Path.Combine(eplan, "proD", "2025", "HStudio.exe"))
            home.SaveSettings(eplan:=eplan)
            Using form = Ui.OpenDashboard()
                ' Rows by version, newest first; columns by product.
                Assert.Equal({"Harness proD Studio 2025", "Pro Panel 2024", "Electric P8 2.9"}, Ui.Tiles(form).Select(Function(tile) tile.Item.Title))
                ' A two-part version maps to major x 100 + minor, so 2.9 gives row 209 with label
                ' 2.9, while the year 2024 stays 2024; the columns number the three products 0, 1
                ' and 2.
                Dim electric = Ui.Tile(form, "Electric P8 2.9")
                Assert.Equal({209, 0}, {electric.Item.GridRow, electric.Item.GridColumn})
                Assert.Equal("2.9", electric.Item.GridRowLabel)
                Assert.Equal({2024, 1}, {Ui.Tile(form, "Pro Panel 2024").Item.GridRow, Ui.Tile(form, "Pro Panel 2024").Item.GridColumn})
                Assert.Equal({2025, 2}, {Ui.Tile(form, "Harness proD Studio 2025").Item.GridRow, Ui.Tile(form, "Harness proD Studio 2025").Item.GridColumn})
                ' The Harness tile carries /Harness as its start arguments.
                Assert.Equal("/Harness", Ui.Tile(form, "Harness proD Studio 2025").Item.Arguments)

                ' Double-clicking a variant must start the EPLAN.exe of the platform with the same
                ' version, passing /Variant: and the variant name, as the start recorded for that
                ' exe shows.
                Ui.Mouse(electric, "OnMouseDoubleClick", MouseButtons.Left)
                Assert.Equal("/Variant:Electric P8", Make.Started(platform))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ShortcutsFolderGroupsAndReloadsByItself()
        Using home As New TestHome()
            Dim shortcuts = home.Folder("shortcuts")
            Dim tool = Make.Executable(Path.Combine(home.Root, "tools", "Draw.exe"))
            ' The link lives in the subfolder 01 Tools and passes /fast to Draw.exe.
            Dim link = ShortcutFiles.CreateLink(home.Folder("shortcuts", "01 Tools"), "Drawing", tool, "/fast")
            ShortcutFiles.CreateWebLink(shortcuts, "Docs", "https://example.com/docs")
            ' An empty subfolder inside a group shows as an item of that group.
            home.Folder("shortcuts", "01 Tools", "Projects")
            home.SaveSettings(shortcuts)
            Using form = Ui.OpenDashboard()
                ' Each subfolder becomes a group titled without its order number, and the header
                ' row adds the item count: the root holds Docs, and Tools holds Drawing and the
                ' Projects folder.
                Assert.Equal({"▼  MY SHORTCUTS   1", "▼  TOOLS   2"}, Ui.Rows(form).Skip(4))
                Assert.Equal("web link", Ui.Tile(form, "Docs").Item.Detail)
                Assert.Equal("folder", Ui.Tile(form, "Projects").Item.Detail)
                Dim drawing = Ui.Tile(form, "Drawing").Item
                ' A link tile shows the target's file name as detail and keeps the full target
                ' path in ShortcutTarget.
                Assert.Equal({"Draw.exe", tool}, {drawing.Detail, drawing.ShortcutTarget})
                ' Reading the link back through a late-bound WScript.Shell object checks that its
                ' /fast arguments were stored.
                Assert.Equal("/fast", CStr(CreateObject("WScript.Shell").CreateShortcut(link).Arguments))

                ' A file added while the window is open must appear without F5.
                File.WriteAllText(Path.Combine(shortcuts, "01 Tools", "notes.txt"), "x")
                ' Up to 50 tries 100 ms apart, about five seconds, pumping messages between tries
                ' so that a queued reload can run on this thread.
                For attempt = 1 To 50
                    If Ui.Tiles(form).Any(Function(tile) tile.Item.Title = "notes.txt") Then Exit For
                    Threading.Thread.Sleep(100)
                    Ui.Pump()
                Next
                Assert.Equal("TXT file", Ui.Tile(form, "notes.txt").Item.Detail)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SearchFiltersStartsFirstMatchAndEscapeClearsThenCloses()
        Using home As New TestHome()
            Dim shortcuts = home.Folder("shortcuts")
            ' report.sh is made executable and starts as a tile; budget.txt and the Viewer link,
            ' whose target lies below drawing-tools, make three tiles in all.
            Dim report = Make.Executable(Path.Combine(shortcuts, "report.sh"))
            File.WriteAllText(Path.Combine(shortcuts, "budget.txt"), "x")
            ShortcutFiles.CreateLink(shortcuts, "Viewer", Make.Executable(Path.Combine(home.Root, "drawing-tools", "view.exe")))
            home.SaveSettings(shortcuts)
            Using form = Ui.OpenDashboard()
                Dim search = Ui.Field(Of TextBox)(form, "m_SearchBox")
                ' onlyMatch sets the search text and returns the title of the one remaining tile;
                ' Single throws when none or several remain.
                Dim onlyMatch = Function(text As String) As String
                                    search.Text = text
                                    Return Ui.Tiles(form).Single().Item.Title
                                End Function
                ' Title, detail and tool tip, in any case.
                Assert.Equal("report.sh", onlyMatch("REPORT"))
                ' txt file matches the detail TXT file of budget.txt, and drawing-tools matches
                ' only the Viewer's tool tip, which holds its target path.
                Assert.Equal("budget.txt", onlyMatch("txt file"))
                Assert.Equal("Viewer", onlyMatch("drawing-tools"))
                search.Text = "report"
                ' Down moves focus from the search box to the first matching tile, and Enter in
                ' the search box then starts that tile.
                Ui.Key(search, Keys.Down)
                Assert.True(Ui.Tile(form, "report.sh").Focused)
                Ui.Key(search, Keys.Enter)
                Assert.NotNull(Make.Started(report))

                ' The first Escape clears a non-empty search and brings all tiles back; the
                ' second, with the search empty, closes the window.
                Ui.Key(form, Keys.Escape)
                Assert.Equal(String.Empty, search.Text)
                Assert.True(Ui.Tiles(form).Count >= 3)
                Ui.Key(form, Keys.Escape)
                Assert.True(form.IsDisposed OrElse Not form.Visible)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TilesStartTheirTargetAndAVanishedTargetRefreshes()
        Using home As New TestHome()
            Dim programs = home.Folder("programs")
            Dim exe = Make.Executable(Path.Combine(programs, "Alpha", "Releases", "1.0", "Alpha.exe"))
            Dim script = home.Folder("config", "ZenviNor", "Tags")
            File.WriteAllText(Path.Combine(script, "Tags.vb"), "' script")
            File.WriteAllText(Path.Combine(script, PackageInstaller.ManifestName), "Type=EplanScript" & vbLf & "Program=Tags" & vbLf & "Script=Tags.vb")
            ' SingleClickStart is set on the returned settings and saved again before the window
            ' opens, so a single left mouse up starts a tile.
            Dim settings = home.SaveSettings(programs:=programs)
            settings.SingleClickStart = True
            settings.Save()
            Using form = Ui.OpenDashboard()
                Ui.Mouse(Ui.Tile(form, "Alpha"), "OnMouseUp", MouseButtons.Left)
                Assert.NotNull(Make.Started(exe))

                ' A script tile is not run: a click copies its script path to the clipboard and
                ' reports it, and the comparison leaves out the first ten characters of the status
                ' text.
                Ui.Mouse(Ui.Tile(form, "Tags"), "OnMouseUp", MouseButtons.Left)
                Assert.StartsWith("Path copied: " & Path.Combine(script, "Tags.vb"), Ui.StatusText(form).Substring(10))
                Assert.Equal(Path.Combine(script, "Tags.vb"), Clipboard.GetText())

                ' With the exe deleted, Enter on the stale tile reports it as gone after OK, and
                ' the refresh that follows drops the tile.
                File.Delete(exe)
                Dim seen = Ui.Answer(Sub() Ui.Key(Ui.Tile(form, "Alpha"), Keys.Enter), Ui.Press("OK"))
                Assert.Contains("'Alpha' no longer exists", seen.Single())
                Assert.DoesNotContain(Ui.Tiles(form), Function(tile) tile.Item.Title = "Alpha")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TileMenuCopiesPathAndOpensFileLocation()
        Using home As New TestHome()
            Dim shortcuts = home.Folder("shortcuts")
            Dim target = Make.Executable(Path.Combine(home.Root, "tools", "Draw.exe"))
            ShortcutFiles.CreateLink(shortcuts, "Drawing", target)
            home.SaveSettings(shortcuts)
            Using form = Ui.OpenDashboard()
                ' Copy path on a link tile copies the link's target, not the path of the .lnk
                ' file.
                Ui.Menu(form, Ui.Tile(form, "Drawing"), "m_TileMenu", "Copy path")
                Assert.Equal(target, Clipboard.GetText())
                ' Open file location must finish without any message box.
                Assert.Empty(Ui.Answer(Sub() Ui.Menu(form, Ui.Tile(form, "Drawing"), "m_TileMenu", "Open file location")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NewRenameAndDeleteGroup()
        Using home As New TestHome()
            Dim shortcuts = home.Folder("shortcuts")
            home.SaveSettings(shortcuts)
            Using form = Ui.OpenDashboard()
                ' Cancel in the name prompt must create no folder.
                Ui.Answer(Sub() Ui.Click(form, "New group..."),
                          Sub(dialog)
                              Ui.All(Of TextBox)(dialog).Single().Text = "01 Tools"
                              Ui.Click(dialog, "Cancel")
                          End Sub)
                Assert.Empty(Directory.GetDirectories(shortcuts))

                ' OK creates the folder under the typed name, and the header shows it upper-cased
                ' without its order number.
                Dim prompts = Ui.Answer(Sub() Ui.Click(form, "New group..."), Ui.EnterText("01 Tools"))
                Assert.StartsWith("New group", prompts.Single())
                Assert.True(Directory.Exists(Path.Combine(shortcuts, "01 Tools")))
                Assert.Contains("▼  TOOLS", Ui.Rows(form))

                ' Rename renames the folder on disk, order number included, and the header follows
                ' the new name.
                Ui.Answer(Sub() Ui.Menu(form, Ui.Header(form, "Tools"), "m_GroupMenu", "Rename group..."), Ui.EnterText("02 Drawings"))
                Assert.True(Directory.Exists(Path.Combine(shortcuts, "02 Drawings")))
                Assert.Contains("▼  DRAWINGS", Ui.Rows(form))

                ' Delete asks first; Yes removes the folder and its header row.
                Ui.Answer(Sub() Ui.Menu(form, Ui.Header(form, "Drawings"), "m_GroupMenu", "Delete group..."), Ui.Press("Yes"))
                Assert.Empty(Directory.GetDirectories(shortcuts))
                Assert.DoesNotContain("▼  DRAWINGS", Ui.Rows(form))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RenameAndDeleteAShortcut()
        Using home As New TestHome()
            Dim shortcuts = home.Folder("shortcuts")
            ShortcutFiles.CreateLink(shortcuts, "Notes", Make.Executable(Path.Combine(home.Root, "tools", "Notes.exe")))
            home.SaveSettings(shortcuts)
            Using form = Ui.OpenDashboard()
                ' F2 renames the link file and keeps its .lnk extension.
                Ui.Answer(Sub() Ui.Key(Ui.Tile(form, "Notes"), Keys.F2), Ui.EnterText("Memo"))
                Assert.Equal({Path.Combine(shortcuts, "Memo.lnk")}, Directory.GetFiles(shortcuts))
                ' Delete asks first and states that only the shortcut goes to the Recycle Bin; No
                ' keeps the file.
                Dim seen = Ui.Answer(Sub() Ui.Key(Ui.Tile(form, "Memo"), Keys.Delete), Ui.Press("No"))
                Assert.Contains("Only the shortcut goes to the Recycle Bin", seen.Single())
                Assert.Single(Directory.GetFiles(shortcuts))
                ' Yes removes the link file and with it the group's only tile.
                Ui.Answer(Sub() Ui.Key(Ui.Tile(form, "Memo"), Keys.Delete), Ui.Press("Yes"))
                Assert.Empty(Directory.GetFiles(shortcuts))
                Assert.Empty(Ui.Tiles(form))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenAllAfterOneConfirmationReportsFailures()
        Using home As New TestHome()
            Dim tools = home.Folder("shortcuts", "Tools")
            Dim first = Make.Executable(Path.Combine(tools, "one.sh"))
            ' Tools holds one.sh and a folder two, so the group menu offers Open all (2).
            Dim second = Make.Executable(Path.Combine(home.Folder("shortcuts", "Tools", "two"), "two.sh"))
            home.SaveSettings(home.Folder("shortcuts"))
            Using form = Ui.OpenDashboard()
                ' The folder goes away after the window has loaded, so its item is still listed
                ' when Open all runs.
                Directory.Delete(Path.GetDirectoryName(second), True)
                ' One confirmation covers both items; the failures then come in a single message
                ' naming each item that failed with its reason, while one.sh still starts.
                Dim seen = Ui.Answer(Sub() Ui.Menu(form, Ui.Header(form, "Tools"), "m_GroupMenu", "Open all (2)"), Ui.Press("Yes"), Ui.Press("OK"))
                Assert.Contains("Open all 2 item(s) of 'Tools'?", seen(0))
                Assert.Contains("1 of 2 item(s) of 'Tools' could not be opened", seen(1))
                Assert.Contains("two: no longer exists", seen(1))
                Assert.NotNull(Make.Started(first))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FoldStateSurvivesARestart()
        Using home As New TestHome()
            File.WriteAllText(Path.Combine(home.Folder("shortcuts", "01 Tools"), "a.txt"), "x")
            home.SaveSettings(home.Folder("shortcuts"))
            Using form = Ui.OpenDashboard()
                ' A left click on a group header folds the group and hides its tiles.
                Ui.Mouse(Ui.Header(form, "Tools"), "OnMouseUp", MouseButtons.Left)
                Assert.Empty(Ui.Tiles(form))
            End Using
            ' The fold is stored as folder: plus the group's folder name, order number included,
            ' so it lasts past a restart.
            Assert.Equal("folder:01 Tools", DashboardSettings.Load().CollapsedGroups)
            Using form = Ui.OpenDashboard()
                ' A folded header shows ▶ and still counts its items.
                Assert.Contains("▶  TOOLS   1", Ui.Rows(form))
                Assert.Empty(Ui.Tiles(form))
                ' The group menu unfolds every group at once and folds every group again, headers
                ' included.
                Ui.Menu(form, Ui.Header(form, "Tools"), "m_GroupMenu", "Unfold all groups")
                Assert.Single(Ui.Tiles(form))
                Ui.Menu(form, Ui.Header(form, "Tools"), "m_GroupMenu", "Fold all groups")
                Assert.All(Ui.Rows(form), Sub(row) Assert.StartsWith("▶", row))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DropMakesShortcutsInTheGroupUnderThePointerAndHandsPackagesToTheInstaller()
        Using home As New TestHome()
            Dim tools = home.Folder("shortcuts", "Tools")
            Dim dropped = Make.Executable(Path.Combine(home.Root, "elsewhere", "Plot.exe"))
            Dim kds = Path.Combine(home.Root, "elsewhere", "tags.kds")
            File.WriteAllText(kds, Make.SignedModule("Quick Tags", "L-1"))
            home.SaveSettings(home.Folder("shortcuts"))
            Using form = Ui.OpenDashboard()
                ' Each drop lands on the Tools header, so its shortcuts go into the Tools folder.
                Dim drop = Sub(data As DataObject) Ui.Drop(Ui.Header(form, "Tools"), data)
                ' A dropped exe becomes Plot.lnk in that group's folder without any question.
                Assert.Empty(Ui.Answer(Sub() drop(New DataObject(DataFormats.FileDrop, New String() {dropped}))))
                Assert.Equal(dropped, ShortcutFiles.GetLinkTarget(Path.Combine(tools, "Plot.lnk")))
                Assert.Equal("Plot", Ui.Tiles(form).Single().Item.Title)

                ' Dropped text holding a URL asks for a name and becomes Manual.url pointing at
                ' that address.
                Ui.Answer(Sub() drop(New DataObject(DataFormats.UnicodeText, "https://www.example.com/manual")), Ui.EnterText("Manual"))
                Assert.Equal("https://www.example.com/manual", ShortcutFiles.GetUrl(Path.Combine(tools, "Manual.url")))

                ' A dropped signed module is handed to the installer instead of becoming a
                ' shortcut; No installs nothing and leaves the two earlier shortcuts as the only
                ' files.
                Dim seen = Ui.Answer(Sub() drop(New DataObject(DataFormats.FileDrop, New String() {kds})), Ui.Press("No"))
                Assert.StartsWith("RalmeLix: Install Quick Tags 1.2.0 for you?", seen.Single())
                Assert.Equal(2, Directory.GetFiles(tools).Length)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ModuleZipInstallsWithItsActivationAndAnotherMachinesModuleIsRefused()
        Using home As New TestHome()
            Dim kds = Make.SignedModule("Quick Tags", "L-1")
            ' The activation's packageHash is the SHA-256 of the module text as upper-case hex
            ' without dashes, tying the activation to this very package.
            Dim hash = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(kds))).Replace("-", "")
            ' The zip holds a manifest of Type=LicensedModule, the module and its activation for
            ' licence L-1, valid until 2099.
            Dim zip = Make.Zip(Path.Combine(home.Root, "QuickTags.zip"), PackageInstaller.ManifestName, "Type=LicensedModule",
                               "tags.kds", kds, "tags.signed", Make.Status("L-1", 1, "2099-01-01T00:00:00Z", packageHash:=hash))
            Dim foreign = Path.Combine(home.Root, "foreign.kds")
            ' The second module is built with a third argument and is expected to be refused as
            ' made for another computer.
            File.WriteAllText(foreign, Make.SignedModule("Other Tags", "L-9", "FFFF0000"))
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                ' Files dropped on the groups panel itself, outside any header, go straight to the
                ' installer.
                Dim drop = Sub(file As String) Ui.Drop(Ui.Field(Of FlowLayoutPanel)(form, "m_GroupsPanel"), New DataObject(DataFormats.FileDrop, New String() {file}))
                ' Yes installs the module into a folder named after it below the module root, with
                ' exactly the three files of the zip, and its tile reads licensed.
                Dim seen = Ui.Answer(Sub() drop(zip), Ui.Press("Yes"))
                Assert.Contains("Activation included, valid until 2099-01-01.", seen.Single())
                Dim folder = Path.Combine(PackageInstaller.DefaultModuleRoot(), "Quick Tags")
                Assert.Equal({"tags.kds", "tags.signed", PackageInstaller.ManifestName}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name, StringComparer.Ordinal))
                Assert.Equal("v1.2.0 licensed", Ui.Tile(form, "Quick Tags").Item.Detail)

                ' The refusal ends in a message only, and no folder is made for the refused
                ' module.
                seen = Ui.Answer(Sub() drop(foreign), Ui.Press("OK"))
                Assert.Contains("Other Tags was made for another computer", seen.Single())
                Assert.False(Directory.Exists(Path.Combine(PackageInstaller.DefaultModuleRoot(), "Other Tags")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ActivationGoesIntoItsModulesFolder()
        Using home As New TestHome()
            ' The installed module's only activation expired in 2020; the dropped renewal carries
            ' revision 2 for the same licence L-1.
            Dim folder = Make.InstalledModule("Quick Tags", "L-1", Make.Status("L-1", 1, "2020-01-01T00:00:00Z"))
            Dim renewal = Path.Combine(home.Root, "renewal.signed")
            File.WriteAllText(renewal, Make.Status("L-1", 2, "2099-01-01T00:00:00Z"))
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                Assert.Equal("activation expired", Ui.Tile(form, "Quick Tags").Item.Detail)
                ' Dropping the .signed file copies it into the folder of the module with that
                ' licence; pumping lets the queued status update and rescan run before the checks.
                Ui.Drop(Ui.Field(Of FlowLayoutPanel)(form, "m_GroupsPanel"), New DataObject(DataFormats.FileDrop, New String() {renewal}))
                Ui.Pump()
                Assert.True(File.Exists(Path.Combine(folder, "renewal.signed")))
                ' The status names the revision, its end date and the target folder, and the tile
                ' turns from expired to licensed.
                Assert.Contains("Activation revision 2 (valid until 2099-01-01) -> " & folder, Ui.StatusText(form))
                Assert.Equal("v1.2.0 licensed", Ui.Tile(form, "Quick Tags").Item.Detail)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UninstallAProgramAndAModule()
        Using home As New TestHome()
            Dim program = Make.InstalledProgram(PackageInstaller.DefaultInstallFolder(), "Beta", "2.0")
            ' A previous-version folder of Beta under _Previous is expected to go together with
            ' the uninstall of Beta.
            Dim previous = home.Folder("data", "Programs", "ZenviNor", "_Previous", "Beta_1.0_20260101-000000")
            Dim moduleFolder = Make.InstalledModule("Quick Tags", "L-1")
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                Ui.Answer(Sub() Ui.Menu(form, Ui.Tile(form, "Beta"), "m_TileMenu", "Uninstall..."), Ui.Press("Yes"))
                Assert.False(Directory.Exists(program))
                Assert.False(Directory.Exists(previous))
                ' A module's uninstall question names it as a licensed EPLAN module; Yes removes
                ' its folder.
                Dim seen = Ui.Answer(Sub() Ui.Menu(form, Ui.Tile(form, "Quick Tags"), "m_TileMenu", "Uninstall..."), Ui.Press("Yes"))
                Assert.Contains("Uninstall the licensed EPLAN module Quick Tags", seen.Single())
                Assert.False(Directory.Exists(moduleFolder))
                Assert.Empty(Ui.Tiles(form))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AlwaysOnTopIsRemembered()
        Using home As New TestHome()
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                ' Checking the box sets TopMost at once and saves AlwaysOnTop, which the next
                ' window restores on the form and on the box.
                Ui.Field(Of CheckBox)(form, "m_TopMostCheck").Checked = True
                Assert.True(form.TopMost)
            End Using
            Assert.True(DashboardSettings.Load().AlwaysOnTop)
            Using form = Ui.OpenDashboard()
                Assert.True(form.TopMost)
                Assert.True(Ui.Field(Of CheckBox)(form, "m_TopMostCheck").Checked)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub F1ShowsTheBuiltInHelpWithoutAManual()
        Using home As New TestHome()
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                Dim helpText As String = Nothing
                ' With no manual present, F1 opens the built-in help dialog, whose text box starts
                ' with the product name and version and then a Purpose section.
                Dim seen = Ui.Answer(Sub() Ui.Key(form, Keys.F1),
                                     Sub(dialog)
                                         helpText = Ui.All(Of TextBox)(dialog).Single().Text
                                         Ui.Click(dialog, "Close")
                                     End Sub)
                Assert.Equal("RalmeLix - Help: ", seen.Single())
                Assert.StartsWith("RalmeLix v1.0.0" & Environment.NewLine & Environment.NewLine & "Purpose", helpText)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CheckForUpdatesWithoutAndWithAnUnsignedLifecycleConfig()
        ' lifecycle.config sits in the base directory that every test shares, so the finally block
        ' removes it again.
        Dim config = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lifecycle.config")
        Using home As New TestHome()
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                ' Without the file, the check ends in a message that online updates are not
                ' configured.
                Dim seen = Ui.Answer(Sub() Ui.Click(form, "Check for updates..."), Ui.Press("OK"))
                Assert.Contains("Online updates are not configured.", seen.Single())
                Try
                    ' A payload with a signature of the key's length that the key did not make.
                    File.WriteAllText(config, "eyJLaW5kIjoiRGVwbG95bWVudCJ9." & Convert.ToBase64String(Enumerable.Repeat(CByte(1), 384).ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c))
                    ' Verification fails, and the message both says that nothing was installed and
                    ' names the invalid signature.
                    seen = Ui.Answer(Sub() Ui.Click(form, "Check for updates..."), Ui.Press("OK"))
                    Assert.Contains("Update check/download failed; nothing was installed.", seen.Single())
                    Assert.Contains("Invalid ZenviNor signature.", seen.Single())
                Finally
                    File.Delete(config)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RefreshRescanOnActivationAndWindowBounds()
        Using home As New TestHome()
            Dim programs = home.Folder("programs")
            Make.Executable(Path.Combine(programs, "Alpha", "Releases", "1.0", "Alpha.exe"))
            home.SaveSettings(programs:=programs)
            Using form = Ui.OpenDashboard()
                Make.Executable(Path.Combine(programs, "Alpha", "Releases", "2.0", "Alpha.exe"))
                ' F5 rescans at once and picks up release 2.0.
                Ui.Key(form, Keys.F5)
                Assert.Equal("v2.0", Ui.Tile(form, "Alpha").Item.Detail)

                Make.Executable(Path.Combine(programs, "Alpha", "Releases", "3.0", "Alpha.exe"))
                ' Activation right after F5 does not rescan, so 3.0 stays unseen and the tile
                ' keeps v2.0.
                Ui.Raise(form, "OnActivated", EventArgs.Empty)
                Assert.Equal("v2.0", Ui.Tile(form, "Alpha").Item.Detail)
                ' With m_LastProgramScan set 31 seconds back by reflection, the next activation
                ' rescans, finds 3.0 and reports the new version in the status bar.
                form.GetType().GetField("m_LastProgramScan", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(form, DateTime.Now.AddSeconds(-31))
                Ui.Raise(form, "OnActivated", EventArgs.Empty)
                Assert.Equal("v3.0", Ui.Tile(form, "Alpha").Item.Detail)
                Assert.EndsWith("New version(s) found: the tiles start the latest release.", Ui.StatusText(form))

                ' Closing saves the bounds as x,y,width,height, and the next window opens at
                ' exactly those bounds.
                form.Bounds = New Rectangle(40, 30, 1150, 700)
                form.Close()
            End Using
            Assert.Equal("40,30,1150,700", DashboardSettings.Load().WindowBounds)
            Using form = Ui.OpenDashboard()
                Assert.Equal(New Rectangle(40, 30, 1150, 700), form.Bounds)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OpenShortcutsFolderCreatesAMissingFolder()
        Using home As New TestHome()
            Dim shortcuts = Path.Combine(home.Root, "missing")
            home.SaveSettings(shortcuts)
            Using form = Ui.OpenDashboard()
                ' No at the question leaves the missing folder uncreated.
                Ui.Answer(Sub() Ui.Click(form, "Open shortcuts folder"), Ui.Press("No"))
                Assert.False(Directory.Exists(shortcuts))
                ' Yes creates the folder, and the shortcuts group header appears in the window.
                Dim seen = Ui.Answer(Sub()
                                         Try
                                             Ui.Click(form, "Open shortcuts folder")
                                         Catch ex As Win32Exception
                                             ' The folder itself opens through the Windows shell, which is not here.
                                         End Try
                                     End Sub, Ui.Press("Yes"))
                Assert.Contains("The shortcuts folder does not exist:", seen.Single())
                Assert.True(Directory.Exists(shortcuts))
                Assert.Contains("▼  MY SHORTCUTS", Ui.Rows(form))
            End Using
            ' A folder that cannot be made (here below a file, as on an offline drive) is reported.
            File.WriteAllText(Path.Combine(home.Root, "file.txt"), String.Empty)
            ' Here the folder path lies below an existing file, so after Yes the last message
            ' reports that it could not be created.
            home.SaveSettings(Path.Combine(home.Root, "file.txt", "links"))
            Using form = Ui.OpenDashboard()
                Dim seen = Ui.Answer(Sub() Ui.Click(form, "Open shortcuts folder"), Ui.Press("Yes"))
                Assert.Contains("The shortcuts folder could not be created:", seen.Last())
            End Using
        End Using
    End Sub

End Class

End Namespace
