Namespace RalmeLix.Tests

''' <summary>The rules of the catalog: which exe a release is, how installed packages merge, names and the EPLAN grid.</summary>
Public Class CatalogTests

    <Fact>
    Public Sub ReleaseExeIsNamedLikeTheProgramElseTheLargest()
        ' Each program folder holds Releases subfolders named by version; the test expects one
        ' tile per program in title order, with Detail taken from the chosen release folder and a
        ' leading v added only when the folder name lacks one.
        Using home As New TestHome()
            Dim programs = home.Folder("programs")
            ' Writes a file of size bytes of x below programs after creating the folders of its
            ' relative path; the size only decides between exes when none counts as named like the
            ' program.
            Dim write = Sub(relative As String, size As Integer) File.WriteAllText(Path.Combine(home.Folder(Path.GetDirectoryName(Path.Combine("programs", relative))), Path.GetFileName(relative)), New String("x"c, size))
            ' Zen Tool: the 10-byte zen-tool.exe must win over the 900-byte Helper.exe, because
            ' its name counts as the program's name despite the different case and the hyphen.
            write("Zen Tool/Releases/1.0/Helper.exe", 900)
            write("Zen Tool/Releases/1.0/zen-tool.exe", 10)
            ' Viewer: ViewerCli.exe is expected over the larger Setup.exe, and the folder name
            ' v2.0 gives the detail v2.0 without a second v.
            write("Viewer/Releases/v2.0/Setup.exe", 900)
            write("Viewer/Releases/v2.0/ViewerCli.exe", 10)
            ' Other: no exe carries the program's name, so the larger one in 1.0 wins; latest is
            ' not a version and 3.0 holds no exe, so the detail stays v1.0.
            write("Other/Releases/1.0/small.exe", 10)
            write("Other/Releases/1.0/large.exe", 900)
            write("Other/Releases/latest/newest.exe", 10)
            write("Other/Releases/3.0/readme.txt", 10)
            ' Neither a .git folder nor an _Archive folder, even one with its own Releases tree,
            ' may yield a tile, as the three titles below confirm.
            home.Folder("programs", ".git")
            home.Folder("programs", "_Archive", "Releases", "9.0")
            Dim items = Catalog.ScanPrograms(New List(Of String) From {programs}).Items
            Assert.Equal({"Other", "Viewer", "Zen Tool"}, items.Select(Function(item) item.Title))
            Assert.Equal({"large.exe", "ViewerCli.exe", "zen-tool.exe"}, items.Select(Function(item) Path.GetFileName(item.Path)))
            Assert.Equal({"v1.0", "v2.0", "v1.0"}, items.Select(Function(item) item.Detail))
        End Using
    End Sub

    <Fact>
    Public Sub InstalledPackagesReplaceOnlyTheSameOrAnOlderListedVersion()
        ' Listed items get no InstalledFolder, while installed ones point at /install/ plus their
        ' title, which the last assertion uses to tell which copy of each name survived.
        Dim listed = Function(title As String, version As String) New DashboardItem With {.Title = title, .ProgramVersion = If(version Is Nothing, Nothing, New Version(version))}
        Dim installed = Function(title As String, version As String) New DashboardItem With {.Title = title, .ProgramVersion = New Version(version), .InstalledFolder = "/install/" & title}
        Dim group As New DashboardGroup
        group.Items.AddRange({listed("Zeta", "2.0"), listed("Alpha-Tool", "1.5"), listed("Beta", "3.0"), listed("Gamma", Nothing)})
        ' Expected: alpha tool replaces Alpha-Tool at the equal version 1.5, Beta 2.9 leaves the
        ' newer listed 3.0 alone, Gamma 0.1 replaces a listed item without a version, and both
        ' Delta packages are added because nothing of that name is listed.
        Catalog.MergeInstalled(group, New List(Of DashboardItem) From {
            installed("alpha tool", "1.5"), installed("Beta", "2.9"), installed("Gamma", "0.1"), installed("Delta", "1.0"), installed("Delta", "2.0")})
        ' The lower-case alpha tool stands before Beta, so the merged items are sorted without
        ' regard to case.
        Assert.Equal({"alpha tool", "Beta", "Delta", "Delta", "Gamma", "Zeta"}, group.Items.Select(Function(item) item.Title))
        Assert.Equal({True, False, True, True, True, False}, group.Items.Select(Function(item) item.InstalledFolder.Length > 0))
    End Sub

    <Fact>
    Public Sub GroupNamesLoseTheirOrderNumber()
        ' A leading number with an optional dot, underscore or hyphen and the following space is
        ' dropped; 10. alone has nothing after it and stays, and a trailing number as in Tools 2
        ' is kept.
        Assert.Equal({"Tools", "Draw", "Plans", "10.", "Tools 2", "Draw"},
                     {"01 Tools", "10. Draw", "2024 Plans", "10.", "Tools 2", "3_-Draw"}.Select(AddressOf Catalog.DisplayGroupName))
    End Sub

    <Fact>
    Public Sub ShortcutGroupsSkipHiddenAndSystemFiles()
        Using home As New TestHome()
            Dim root = home.Folder("shortcuts")
            ' desktop.ini, Thumbs.db and a name starting with a dot must produce no tile;
            ' report.pdf and README must.
            For Each name In {"desktop.ini", "Thumbs.db", ".hidden", "report.pdf", "README"}
                File.WriteAllText(Path.Combine(root, name), "x")
            Next
            ' A folder whose name starts with a dot must not become a group of its own.
            home.Folder("shortcuts", ".sync")
            ' Make.Executable creates gone.exe and the deletion removes it again, so the link made
            ' next points at a path that no longer exists.
            File.Delete(Make.Executable(Path.Combine(home.Root, "gone", "gone.exe")))
            ShortcutFiles.CreateLink(root, "broken", Path.Combine(home.Root, "gone", "gone.exe"))
            Dim groups = Catalog.ScanShortcuts(root)
            ' Files lying directly in the root form the single group My shortcuts.
            Assert.Equal({"My shortcuts"}, groups.Select(Function(group) group.Title))
            Assert.Equal({"broken", "README", "report.pdf"}, groups(0).Items.Select(Function(item) item.Title))
            ' The broken link reads target missing and warns, a file without extension reads file,
            ' and others show their upper-cased extension, as PDF file; broken before README shows
            ' a case-insensitive order.
            Assert.Equal({"target missing", "file", "PDF file"}, groups(0).Items.Select(Function(item) item.Detail))
            Assert.True(groups(0).Items(0).Warning)
        End Using
    End Sub

    <Fact>
    Public Sub EplanPlatformWithoutVariantAndVariantWithoutPlatform()
        Using home As New TestHome()
            Dim eplan = home.Folder("eplan")
            ' A 2.10 platform without any variant becomes its own tile EPLAN 2.10, with row 210
            ' from 2 x 100 + 10, column 999, the version as row label and no arguments.
            Make.Executable(Path.Combine(eplan, "Platform", "2.10", "Bin", "EPLAN.exe"))
            ' Fluid 2.9 has a Cfg\EPLSET.XML but no 2.9 platform, and Electric P8 Data is not
            ' taken as a variant of 2.10, so the platform stays alone.
            File.WriteAllText(Path.Combine(home.Folder("eplan", "Fluid", "2.9", "Cfg"), "EPLSET.XML"), "<x/>")
            File.WriteAllText(Path.Combine(home.Folder("eplan", "Electric P8 Data", "2.10", "Cfg"), "EPLSET.XML"), "<x/>")
            ' The second root does not exist and must be skipped without an error.
            Dim group = Catalog.ScanEplan(New List(Of String) From {eplan, Path.Combine(home.Root, "missing")})
            Dim platform = group.Items.Single()
            Assert.Equal("EPLAN 2.10", platform.Title)
            Assert.Equal({210, 999}, {platform.GridRow, platform.GridColumn})
            Assert.Equal("2.10", platform.GridRowLabel)
            Assert.Equal(String.Empty, platform.Arguments)
        End Using
    End Sub

End Class

End Namespace
