' Builds the dashboard's groups and items by scanning folders, package manifests and the
' local-machine registry. Each program folder gives one item, taken from its newest Releases
' version, else its newest bin build, else its .lnk files; ScanInstalled and MergeInstalled then
' fold manifest-backed installs into that group by normalized name. ScanEplan gathers platform
' exes keyed by version and variants keyed by name and version, first from folders and then from
' the registry. It pairs each variant with the platform path that shares the longest prefix,
' appends ScanProD's items and lets AssignGrid place everything in rows and columns. ScanScripts
' and ScanShortcuts read their own folder trees, and the Safe* helpers turn missing or unreadable
' folders into empty listings.
Imports System.IO
Imports Microsoft.Win32

Namespace RalmeLix

''' <summary>
''' Collects what to show on the dashboard: ZenviNor programs, installed packages,
''' EPLAN scripts and modules, EPLAN installations, EPLAN Harness / Cable proD
''' workstations and the shortcuts in the shortcut root folder.
''' </summary>
Public NotInheritable Class Catalog

    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is used only through its Shared
    ''' functions and is never instantiated from outside.
    ''' </summary>
    Private Sub New()
    End Sub

    'The folders under an EPLAN installation folder that never hold a variant.
    Private Shared ReadOnly NonVariantFolders As String() = {
        "platform", "common", "elm", "prod", "cogineer",
        "download manager", "setup manager", "rittal add-on"}

    'Files with these names are left out of the shortcut groups.
    Private Shared ReadOnly SkippedFileNames As String() = {"desktop.ini", "thumbs.db"}

    ''' <summary>ZenviNor-branded programs: every package in the given folders.
    ''' proD and EPLAN live in their own groups.</summary>
    Public Shared Function ScanPrograms(ByVal folders As List(Of String)) As DashboardGroup
        ' Each folder is a root whose direct subfolders are programs, visited in case-insensitive
        ' name order. Per program, the first source that yields something wins: the newest
        ' release, then the newest bin build, then the .lnk files. A program therefore never gets
        ' items from two sources.
        Dim programs As New DashboardGroup With {.Title = "ZenviNor programs"}
        ' The hint ends with a period when no folders are configured. Otherwise it names them,
        ' e.g. two folders give "...; programs in C:\A; D:\B appear with ...".
        programs.EmptyText = "No ZenviNor programs yet. Drop a ZenviNor program package (.zip) on this window or click Install program... to install it" &
            If(folders.Count = 0, ".", "; programs in " & String.Join("; ", folders) & " appear with Releases\<version>\<name>.exe.")

        For Each folder In folders
            ' A configured folder that does not exist is skipped silently, so a stale setting only
            ' yields an emptier group.
            If Not Directory.Exists(folder) Then Continue For
            For Each programFolder In Directory.GetDirectories(folder).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
                Dim programName = Path.GetFileName(programFolder)
                ' StartsWith is ordinal, but the archive name is compared ignoring case, so
                ' "_archive" is skipped too.
                If programName.StartsWith(".", StringComparison.Ordinal) OrElse
                   String.Equals(programName, "_Archive", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                'Latest released version first: <folder>\<program>\Releases\<version>\<name>.exe
                Dim releaseItem = FindLatestRelease(programFolder)
                ' FindLatestBuild runs only when no parseable version folder holding an exe
                ' exists; its item carries Warning.
                If releaseItem Is Nothing Then releaseItem = FindLatestBuild(programFolder)
                If releaseItem IsNot Nothing Then
                    programs.Items.Add(releaseItem)
                    Continue For
                End If
                'No release and no build: list the shortcuts in the program folder.
                For Each linkFile In SafeGetFiles(programFolder, "*.lnk")
                    programs.Items.Add(New DashboardItem With {
                        .Title = Path.GetFileNameWithoutExtension(linkFile),
                        .Detail = "shortcut",
                        .Path = linkFile,
                        .Kind = ItemKind.Program,
                        .ToolTip = linkFile & Environment.NewLine & "Target: " & ShortcutFiles.GetLinkTarget(linkFile)
                    })
                Next
            Next
        Next

        Return programs
    End Function

    ''' <summary>The latest version folder under <programFolder>\Releases that holds
    ''' the program exe, with version number and exe path; Nothing when there is no
    ''' release yet.</summary>
    Private Shared Function FindLatestRelease(ByVal programFolder As String) As DashboardItem
        ' Version folders are compared as System.Version, not as text, so "1.10.0" beats "1.9.2".
        ' A leading v or V is trimmed, and a name TryParse refuses, such as "1" or "beta", is
        ' skipped.
        Dim releasesFolder = Path.Combine(programFolder, "Releases")
        If Not Directory.Exists(releasesFolder) Then Return Nothing
        Dim programName = Path.GetFileName(programFolder)
        Dim bestVersion As System.Version = Nothing
        Dim bestExe As String = Nothing
        Dim releaseCount As Integer = 0
        For Each versionFolder In Directory.GetDirectories(releasesFolder)
            Dim versionText = Path.GetFileName(versionFolder).TrimStart("v"c, "V"c)
            Dim versionNumber As System.Version = Nothing
            If Not System.Version.TryParse(versionText, versionNumber) Then Continue For
            ' A version folder without any exe does not count; releaseCount only counts folders
            ' that parsed and held an exe, and the tooltip shows it.
            Dim exe = PickExe(SafeGetFiles(versionFolder, "*.exe"), programName)
            If exe Is Nothing Then Continue For
            releaseCount += 1
            ' Strict greater-than: when two folders parse to the same version ("v2.0" and "2.0"),
            ' the one GetDirectories listed first is kept.
            If bestVersion Is Nothing OrElse versionNumber > bestVersion Then
                bestVersion = versionNumber
                bestExe = exe
            End If
        Next
        ' Returning Nothing makes ScanPrograms fall back to FindLatestBuild. bestVersion is set
        ' whenever bestExe is, so the ToString below always has a value.
        If bestExe Is Nothing Then Return Nothing
        Return New DashboardItem With {
            .Title = programName,
            .Detail = "v" & bestVersion.ToString(),
            .Path = bestExe,
            .Kind = ItemKind.Program,
            .ProgramVersion = bestVersion,
            .ToolTip = bestExe & Environment.NewLine & "Latest of " & releaseCount.ToString() & " release(s) in " & releasesFolder
        }
    End Function

    ''' <summary>The packages installed in the install folder: every folder with a
    ''' package info file, so the uninstall can remove it again.</summary>
    Public Shared Function ScanInstalled(ByVal installFolder As String) As List(Of DashboardItem)
        Dim items As New List(Of DashboardItem)
        ' SafeGetDirectories gives an empty array for a missing install folder, so a first run
        ' returns an empty list; packages come in case-insensitive folder order.
        For Each packageFolder In SafeGetDirectories(installFolder).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
            Dim iniFile = Path.Combine(packageFolder, PackageInstaller.ManifestName)
            'Folders starting with _ are not installed packages.
            If Path.GetFileName(packageFolder).StartsWith("_", StringComparison.Ordinal) OrElse
               Not File.Exists(iniFile) Then Continue For
            Dim fields As Dictionary(Of String, String)
            ' A manifest that cannot be read or parsed skips that package instead of failing the
            ' whole scan.
            Try
                fields = PackageInstaller.ParseIni(File.ReadAllText(iniFile))
            Catch
                Continue For
            End Try
            Dim packageType As String = Nothing
            ' Script packages use the same manifest but are listed by ScanScripts; the type value
            ' is trimmed and compared ignoring case.
            If fields.TryGetValue("type", packageType) AndAlso
               String.Equals(packageType.Trim(), PackageInstaller.ScriptType, StringComparison.OrdinalIgnoreCase) Then
                Continue For 'EPLAN scripts are not programs
            End If
            Dim programName As String = Nothing
            Dim version As String = Nothing
            Dim exeName As String = Nothing
            Dim installedAt As String = Nothing
            fields.TryGetValue("program", programName)
            fields.TryGetValue("version", version)
            fields.TryGetValue("exe", exeName)
            fields.TryGetValue("installedat", installedAt)
            ' If(exeName, String.Empty) keeps Nothing out of Path.Combine; with no exe name the
            ' path is just the folder, and broken is already set by the IsNullOrEmpty test.
            Dim exePath = Path.Combine(packageFolder, If(exeName, String.Empty))
            ' A broken package is still listed, with Warning and a Path pointing at its folder, so
            ' it can be uninstalled through InstalledFolder even when its exe is gone.
            Dim broken = String.IsNullOrEmpty(exeName) OrElse Not File.Exists(exePath)
            ' ParseVersion never returns Nothing: a missing version field gives 0.0, which
            ' MergeInstalled then treats as the oldest possible version.
            items.Add(New DashboardItem With {
                .Title = If(String.IsNullOrEmpty(programName), Path.GetFileName(packageFolder), programName),
                .Detail = If(broken, "exe missing", "v" & version & " installed"),
                .Warning = broken,
                .Path = If(broken, packageFolder, exePath),
                .Kind = ItemKind.Program,
                .ProgramVersion = ParseVersion(version),
                .InstalledFolder = packageFolder,
                .ToolTip = If(broken, packageFolder, exePath) &
                Environment.NewLine & "Installed " & If(installedAt, "?") & " from a ZenviNor package; right-click: Uninstall"
            })
        Next
        Return items
    End Function

    ''' <summary>The installed EPLAN scripts and licensed modules for the current
    ''' user: the script folders under scripts\ and the module folders under
    ''' scripts\Modules\ with their activation; Nothing when there are none.</summary>
    Public Shared Function ScanScripts(ByVal scriptRoot As String) As DashboardGroup
        Dim scripts As New DashboardGroup With {.Title = "EPLAN scripts"}
        ' Script folders sit directly under scriptRoot. IsScriptFolder and the manifest read are
        ' inside the Try, so an error in either drops only that folder.
        For Each scriptFolder In SafeGetDirectories(scriptRoot).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
            If Path.GetFileName(scriptFolder).StartsWith("_", StringComparison.Ordinal) Then Continue For
            Dim fields As Dictionary(Of String, String)
            Try
                If Not PackageInstaller.IsScriptFolder(scriptFolder) Then Continue For
                fields = PackageInstaller.ParseIni(File.ReadAllText(Path.Combine(scriptFolder, PackageInstaller.ManifestName)))
            Catch
                Continue For
            End Try
            Dim programName As String = Nothing
            Dim version As String = Nothing
            Dim scriptFile As String = Nothing
            Dim installedAt As String = Nothing
            fields.TryGetValue("program", programName)
            fields.TryGetValue("version", version)
            fields.TryGetValue("script", scriptFile)
            fields.TryGetValue("installedat", installedAt)
            ' As in ScanInstalled, a missing script field or file marks the item broken and points
            ' Path at the folder.
            Dim scriptPath = Path.Combine(scriptFolder, If(scriptFile, String.Empty))
            Dim broken = String.IsNullOrEmpty(scriptFile) OrElse Not File.Exists(scriptPath)
            scripts.Items.Add(New DashboardItem With {
                .Title = If(String.IsNullOrEmpty(programName), Path.GetFileName(scriptFolder), programName),
                .Detail = If(broken, "script missing", "v" & version & " installed"),
                .Warning = broken,
                .Path = If(broken, scriptFolder, scriptPath),
                .Kind = ItemKind.Script,
                .ProgramVersion = ParseVersion(version),
                .InstalledFolder = scriptFolder,
                .ToolTip = If(broken, scriptFolder, scriptPath) &
                Environment.NewLine & "EPLAN script, installed " & If(installedAt, "?") & " for this user." &
                Environment.NewLine & "Click: show the script and copy its path; load it in EPLAN with Utilities > Scripts > Load. Right-click: Uninstall"
            })
        Next
        ' Module folders live one level deeper, under the ModuleFolderName subfolder, and join the
        ' same group after all scripts, each loop in its own name order.
        For Each moduleFolder In SafeGetDirectories(Path.Combine(scriptRoot, PackageInstaller.ModuleFolderName)).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
            If Path.GetFileName(moduleFolder).StartsWith("_", StringComparison.Ordinal) Then Continue For
            Dim fields As Dictionary(Of String, String)
            Try
                If Not PackageInstaller.IsModuleFolder(moduleFolder) Then Continue For
                fields = PackageInstaller.ParseIni(File.ReadAllText(Path.Combine(moduleFolder, PackageInstaller.ManifestName)))
            Catch
                Continue For
            End Try
            Dim programName As String = Nothing
            Dim version As String = Nothing
            Dim moduleFile As String = Nothing
            Dim installedAt As String = Nothing
            Dim licensee As String = Nothing
            Dim expires As String = Nothing
            fields.TryGetValue("program", programName)
            fields.TryGetValue("version", version)
            fields.TryGetValue("module", moduleFile)
            fields.TryGetValue("installedat", installedAt)
            fields.TryGetValue("licensee", licensee)
            fields.TryGetValue("expires", expires)
            Dim modulePath = Path.Combine(moduleFolder, If(moduleFile, String.Empty))
            Dim broken = String.IsNullOrEmpty(moduleFile) OrElse Not File.Exists(modulePath)
            Dim licenseId As String = Nothing
            fields.TryGetValue("licenseid", licenseId)
            ' LatestActivation receives every *.signed file in the module folder together with the
            ' manifest's licenseid, or empty when that is missing. A Nothing result selects the
            ' "no activation file" note.
            Dim latest = PackageInstaller.LatestActivation(
                Directory.GetFiles(moduleFolder, "*.signed"), If(licenseId, String.Empty))
            ' Only an activation that was found and is expired counts; a missing activation does
            ' not set Warning and only changes the tooltip note.
            Dim expired = latest IsNot Nothing AndAlso latest.IsExpired
            Dim activationNote = If(latest Is Nothing,
                "No activation file here (ask ZenviNor for the module zip, or it was imported in EPLAN).",
                "Activation " & If(expired, "EXPIRED on ", "valid until ") & latest.ExpiresText & " (revision " & latest.Revision.ToString() & ").")
            scripts.Items.Add(New DashboardItem With {
                .Title = If(String.IsNullOrEmpty(programName), Path.GetFileName(moduleFolder), programName),
                .Detail = If(broken, "module missing", If(expired, "activation expired", "v" & version & " licensed")),
                .Warning = broken OrElse expired,
                .Path = If(broken, moduleFolder, modulePath),
                .Kind = ItemKind.Script,
                .ProgramVersion = ParseVersion(version),
                .InstalledFolder = moduleFolder,
                .ToolTip = If(broken, moduleFolder, modulePath) &
                Environment.NewLine & "Licensed EPLAN module for " & If(String.IsNullOrEmpty(licensee), "?", licensee) &
                ", " & If(String.IsNullOrEmpty(expires), "?", expires) & ", installed " & If(installedAt, "?") & "." &
                Environment.NewLine & activationNote &
                Environment.NewLine & "The ZenviNor Licensed Loader checks the license and loads it at the next EPLAN start (or Manage > Sync scripts). Right-click: Uninstall"
            })
        Next
        ' Unlike ScanPrograms, an empty result is Nothing rather than an empty group, so callers
        ' must check before showing it.
        Return If(scripts.Items.Count > 0, scripts, Nothing)
    End Function

    ''' <summary>Adds the installed packages to the program group, matched by name;
    ''' an installed package of the same or a newer version replaces the listed item.</summary>
    Public Shared Sub MergeInstalled(ByVal group As DashboardGroup, ByVal installed As List(Of DashboardItem))
        ' Each installed item is matched against the group as it stands at that moment. Items
        ' added by earlier iterations come from ScanInstalled and carry an install folder, so the
        ' filter below never matches them.
        For Each installedItem In installed
            Dim targetName = Normalize(installedItem.Title)
            ' Only items without an install folder are candidates, so an installed package never
            ' replaces another installed one. Names are compared after Normalize: "Pelno-Mex Tool"
            ' matches "pelno mex tool".
            Dim existing = group.Items.FirstOrDefault(
                Function(other) other.InstalledFolder.Length = 0 AndAlso
                    Normalize(other.Title) = targetName)
            ' No listed item with that name: the installed package is simply added.
            If existing Is Nothing Then
                group.Items.Add(installedItem)
            ElseIf existing.ProgramVersion Is Nothing OrElse
                   installedItem.ProgramVersion >= existing.ProgramVersion Then
                ' Replacing in place keeps the position, but the sort below reorders everything
                ' anyway.
                group.Items(group.Items.IndexOf(existing)) = installedItem
            End If
        Next
        ' Items are sorted by title only, ignoring case; List.Sort is not stable, so two items
        ' with equal titles may trade places.
        group.Items.Sort(Function(first, second) StringComparer.OrdinalIgnoreCase.Compare(first.Title, second.Title))
    End Sub

    ''' <summary>
    ''' Searches every exe below the program folder through SafeGetFilesRecursive, keeps those in a
    ''' bin folder, and returns the preferred one as an unreleased item with Warning set. Returns
    ''' Nothing when none qualify.
    ''' </summary>
    Private Shared Function FindLatestBuild(ByVal programFolder As String) As DashboardItem
        Dim programName = Path.GetFileName(programFolder)
        Dim candidates As New List(Of FileInfo)
        For Each exeFile In SafeGetFilesRecursive(programFolder, "*.exe")
            ' The path tests run on the lowercased full path with backslash separators, so
            ' "Bin\Release" still matches "\bin\".
            Dim lowerPath = exeFile.ToLowerInvariant()
            If Not lowerPath.Contains("\bin\") Then Continue For
            If lowerPath.Contains("\obj\") OrElse lowerPath.Contains("\_archive\") Then Continue For
            ' Hosting and dump helper exes found in build output are never candidates.
            If lowerPath.EndsWith(".vshost.exe", StringComparison.Ordinal) OrElse
               lowerPath.EndsWith("\createdump.exe", StringComparison.Ordinal) Then Continue For
            candidates.Add(New FileInfo(exeFile))
        Next
        If candidates.Count = 0 Then Return Nothing
        'Prefer a Release build; among equals take the most recent file.
        Dim latest = candidates _
            .OrderByDescending(Function([file]) [file].FullName.ToLowerInvariant().Contains("\release\")) _
            .ThenByDescending(Function([file]) [file].LastWriteTimeUtc) _
            .First()
        ' The file version labels the build when present; without one, the local last-write date
        ' is shown instead, formatted yyyy-MM-dd.
        Dim version = FileVersionInfo.GetVersionInfo(latest.FullName).FileVersion
        Return New DashboardItem With {
            .Title = programName,
            .Detail = "build " & If(String.IsNullOrEmpty(version), latest.LastWriteTime.ToString("yyyy-MM-dd"), version) & ", not released",
            .Path = latest.FullName,
            .Kind = ItemKind.Program,
            .Warning = True,
            .ToolTip = latest.FullName &
                       Environment.NewLine & "No Releases\<version> folder: the newest build (" &
                       latest.LastWriteTime.ToString("yyyy-MM-dd HH:mm") & ") is shown."
        }
    End Function

    ''' <summary>The release exe of one version folder: named like the program, else
    ''' the largest exe.</summary>
    Private Shared Function PickExe(ByVal files As String(), ByVal programName As String) As String
        ' With a single exe no name matching happens: it is the release exe whatever its name.
        If files.Length = 0 Then Return Nothing
        If files.Length = 1 Then Return files(0)
        Dim target = Normalize(programName)
        ' First pass is an exact match after Normalize, so "My-Tool.exe" matches program "my
        ' tool"; FirstOrDefault keeps the first file in GetFiles order.
        Dim match = files.FirstOrDefault(Function([file]) Normalize(Path.GetFileNameWithoutExtension([file])) = target)
        If match Is Nothing Then
            ' Second try: either name contains the other, so program "ZenviNor Tool" matches
            ' "Tool.exe".
            match = files.FirstOrDefault(Function([file]) target.Contains(Normalize(Path.GetFileNameWithoutExtension([file]))) OrElse
                                                          Normalize(Path.GetFileNameWithoutExtension([file])).Contains(target))
        End If
        ' Last resort when no name relates: the largest file by byte length, e.g. a 2 MB exe over
        ' a 200 KB one.
        Return If(match, files.OrderByDescending(Function([file]) New FileInfo([file]).Length).First())
    End Function

    ''' <summary>
    ''' Keeps only letters and digits and lowercases them, so spaces, dashes, dots and underscores
    ''' never affect a comparison. A name made only of punctuation becomes empty.
    ''' </summary>
    Private Shared Function Normalize(ByVal text As String) As String
        Return New String(text.Where(Function(character) Char.IsLetterOrDigit(character)).ToArray()).ToLowerInvariant()
    End Function

    ''' <summary>The EPLAN installations as a grid: the variants found in the given
    ''' folders and in the registry, each started through its platform with /Variant,
    ''' the platforms without a variant, and the proD workstations.</summary>
    Public Shared Function ScanEplan(ByVal folders As List(Of String)) As DashboardGroup
        ' Works in three steps: collect platforms and variants from folders and then the registry,
        ' turn them into sortable entries, then append ScanProD's items and let AssignGrid place
        ' every item.
        Dim eplan As New DashboardGroup With {.Title = "EPLAN", .IsGrid = True}
        eplan.EmptyText = "No EPLAN installation found (EPLAN registry and " &
            If(folders.Count = 0, "no folder set", String.Join("; ", folders)) & "). Folders: Settings..."
        ' platforms maps a version text (a Platform subfolder or registry key name) to the
        ' distinct exe paths found for it. variants maps "name|version" to the first variant seen.
        ' Both dictionaries ignore case.
        Dim platforms As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim variants As New Dictionary(Of String, EplanVariant)(StringComparer.OrdinalIgnoreCase)

        For Each folder In folders
            If Not Directory.Exists(folder) Then Continue For
            'The folder itself may be an EPLAN installation folder, or hold several of them.
            Dim installFolders As New List(Of String) From {folder}
            ' Only the folder itself and its direct children are treated as install folders, so an
            ' installation two levels down is not found.
            installFolders.AddRange(SafeGetDirectories(folder))
            For Each installFolder In installFolders
                ' Platform exes are expected at <install>\Platform\<version>\Bin; AddPlatform
                ' drops a version whose exe file is missing.
                For Each platformFolder In SafeGetDirectories(Path.Combine(installFolder, "Platform"))
                    AddPlatform(platforms, Path.GetFileName(platformFolder), Path.Combine(platformFolder, "Bin", "EPLAN.exe"))
                Next
                For Each productFolder In SafeGetDirectories(installFolder)
                    Dim productName = Path.GetFileName(productFolder)
                    ' NonVariantFolders holds lowercase names, so the product name is lowercased
                    ' before the lookup.
                    If NonVariantFolders.Contains(productName.ToLowerInvariant()) OrElse
                       productName.EndsWith(" Data", StringComparison.OrdinalIgnoreCase) OrElse
                       productName.StartsWith("Industry Package", StringComparison.OrdinalIgnoreCase) Then Continue For
                    For Each versionFolder In SafeGetDirectories(productFolder)
                        ' A product\version folder counts as a variant only when its Cfg subfolder
                        ' holds a file matching EPLSET*.XML; the version folder's name becomes the
                        ' version text.
                        If SafeGetFiles(Path.Combine(versionFolder, "Cfg"), "EPLSET*.XML").Length > 0 Then
                            AddVariant(variants, productName, Path.GetFileName(versionFolder), versionFolder)
                        End If
                    Next
                Next
            Next
        Next
        ' Registry entries are added after the folder scan. AddVariant keeps the first entry per
        ' key, so a variant found in a folder keeps that folder even when the registry names
        ' another.
        AddRegisteredEplan(platforms, variants)

        Dim usedPlatforms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        'Sort keys: version, then Electric P8 before the other variants, then the platforms without a variant.
        Dim entries As New List(Of Tuple(Of System.Version, Integer, DashboardItem))
        For Each variantInfo In variants.Values
            ' Variants whose version text has no platform exe are left out entirely; each picked
            ' exe is remembered so it is not listed again as a bare platform.
            Dim platformExe = PickPlatform(platforms, variantInfo.VersionText, variantInfo.Folder)
            If platformExe Is Nothing Then Continue For
            usedPlatforms.Add(platformExe)
            ' The variant name is quoted after /Variant:, e.g. /Variant:"Pro Panel", so a name
            ' with spaces stays one argument.
            Dim arguments = "/Variant:""" & variantInfo.Name & """"
            Dim item As New DashboardItem With {
                .Title = variantInfo.Name & " " & variantInfo.VersionText,
                .Detail = BuildDetail(platformExe),
                .Path = platformExe,
                .Arguments = arguments,
                .Kind = ItemKind.Eplan
            }
            item.ToolTip = """" & platformExe & """ " & arguments & Environment.NewLine & "Variant folder: " & variantInfo.Folder
            ' The sort key is the parsed version (never Nothing), then 0 for the named main
            ' variant and 1 for any other; bare platforms below get 2.
            entries.Add(Tuple.Create(ParseVersion(variantInfo.VersionText),
                                     If(String.Equals(variantInfo.Name, "Electric P8", StringComparison.OrdinalIgnoreCase), 0, 1),
                                     item))
        Next
        For Each platform In platforms
            ' One version can hold several exes from different install roots. Each exe not paired
            ' with a variant becomes its own item without Arguments, which AssignGrid then places
            ' in column 999.
            For Each exe In platform.Value.Where(Function(exePath) Not usedPlatforms.Contains(exePath))
                entries.Add(Tuple.Create(ParseVersion(platform.Key), 2, New DashboardItem With {
                    .Title = "EPLAN " & platform.Key,
                    .Detail = BuildDetail(exe),
                    .Path = exe,
                    .Kind = ItemKind.Eplan,
                    .ToolTip = exe & Environment.NewLine & "No variant found for this platform: EPLAN asks for the variant at start."
                }))
            Next
        Next
        ' Order: newest version first, then the key, then the title ignoring case. At 2024, for
        ' example: the main variant, then the other variants alphabetically, then any bare
        ' platform.
        eplan.Items.AddRange(entries.OrderByDescending(Function(entry) entry.Item1).ThenBy(Function(entry) entry.Item2).ThenBy(Function(entry) entry.Item3.Title, StringComparer.OrdinalIgnoreCase).Select(Function(entry) entry.Item3))
        ' The second group's items go after the sorted entries in ScanProD's own newest-first
        ' order; they are not merged into the version sort.
        eplan.Items.AddRange(ScanProD(folders).Items)
        ' AssignGrid runs last so that it sees both kinds of item.
        AssignGrid(eplan.Items)
        Return eplan
    End Function

    ' Column order of the EPLAN grid; other products follow, sorted by name.
    Private Shared ReadOnly ColumnOrder As String() = {
        "Electric P8", "Pro Panel", "Harness proD Studio", "Harness proD Library",
        "Cable proD Studio", "Cable proD Library", "Fluid", "CPM", "Preplanning"}

    ''' <summary>Assigns every item of the grid group its version row and product column.</summary>
    Private Shared Sub AssignGrid(ByVal items As List(Of DashboardItem))
        ' products caches ProductOf per item, so the second loop and the extras list work from the
        ' same value.
        Dim products As New Dictionary(Of DashboardItem, String)
        For Each item In items
            Dim product = ProductOf(item)
            products(item) = product
            'Rows: year versions (1000 and up) by their major number, older versions as major * 100 + minor.
            Dim version = ParseVersion(If(item.Detail.StartsWith("build ", StringComparison.Ordinal), item.Detail.Substring(6), String.Empty))
            ' Fallback to the title: the regex takes the first dotted number, else four digits. In
            ' "Variant X8 2.9" the 8 is skipped because no dot follows it, so "2.9" is used.
            If version.Major = 0 Then version = ParseVersion(Text.RegularExpressions.Regex.Match(item.Title, "\d+(\.\d+)+|\d{4}").Value)
            ' Major 2024 gives row 2024 and label "2024"; 2.9 gives row 209 and label "2.9"; a
            ' version still at 0.0 gives row 0 and label "?".
            item.GridRow = If(version.Major >= 1000, version.Major, version.Major * 100 + Math.Max(0, version.Minor))
            item.GridRowLabel = If(version.Major >= 1000, version.Major.ToString(), If(version.Major > 0, version.Major.ToString() & "." & Math.Max(0, version.Minor).ToString(), "?"))
        Next
        'Products without a fixed column come after the known ones, sorted by name.
        Dim extras = products.Values.Where(Function(product) product.Length > 0 AndAlso Not ColumnOrder.Contains(product, StringComparer.OrdinalIgnoreCase)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(product) product, StringComparer.OrdinalIgnoreCase).ToList()
        For Each item In items
            Dim product = products(item)
            Dim column = Array.FindIndex(ColumnOrder, Function(name) String.Equals(name, product, StringComparison.OrdinalIgnoreCase))
            ' "Fluid" is index 6. With extras ["Alpha", "Beta"], "Beta" gets 9 + 1 = 10. An empty
            ' product gets 999, after every other column.
            item.GridColumn = If(column >= 0, column, If(product.Length > 0, ColumnOrder.Length + extras.FindIndex(Function(name) String.Equals(name, product, StringComparison.OrdinalIgnoreCase)), 999))
        Next
    End Sub

    ''' <summary>The product from the item title: title without the version suffix;
    ''' empty for items without start arguments.</summary>
    Private Shared Function ProductOf(ByVal item As DashboardItem) As String
        ' Strips a trailing whitespace-separated version: "Studio 2025" becomes "Studio" and
        ' "Variant X8 2.9" becomes "Variant X8". A title without a trailing number is kept whole.
        Return If(item.Arguments.Length = 0, String.Empty,
                  Text.RegularExpressions.Regex.Replace(item.Title, "\s+\d+(\.\d+)*$", String.Empty).Trim())
    End Function

    'One EPLAN variant with its version and install folder.
    Private Class EplanVariant
        ''' <summary>
        ''' AddVariant stores Folder with its trailing backslash removed; PickPlatform compares it
        ''' character by character against exe paths.
        ''' </summary>
        Public Property Name As String = String.Empty
        Public Property VersionText As String = String.Empty
        Public Property Folder As String = String.Empty
    End Class

    ''' <summary>
    ''' Records the exe only when the version text is non-empty and the file exists. GetFullPath
    ''' collapses relative or ".." spellings of one path, and the case-insensitive Contains keeps
    ''' differently cased duplicates out.
    ''' </summary>
    Private Shared Sub AddPlatform(ByVal platforms As Dictionary(Of String, List(Of String)), ByVal versionText As String, ByVal exe As String)
        If String.IsNullOrEmpty(versionText) OrElse Not File.Exists(exe) Then Return
        Dim exePath = Path.GetFullPath(exe)
        Dim list As List(Of String) = Nothing
        If Not platforms.TryGetValue(versionText, list) Then
            list = New List(Of String)
            platforms(versionText) = list
        End If
        If Not list.Contains(exePath, StringComparer.OrdinalIgnoreCase) Then list.Add(exePath)
    End Sub

    Private Shared Sub AddVariant(ByVal variants As Dictionary(Of String, EplanVariant), ByVal name As String, ByVal versionText As String, ByVal folder As String)
        ' The key joins name and version with |, e.g. "Pro Panel|2.9". Duplicates and entries with
        ' an empty name or version are ignored, so whoever registers a pair first decides its
        ' folder.
        Dim key = name & "|" & versionText
        If String.IsNullOrEmpty(name) OrElse String.IsNullOrEmpty(versionText) OrElse variants.ContainsKey(key) Then Return
        variants(key) = New EplanVariant With {.Name = name, .VersionText = versionText, .Folder = folder.TrimEnd("\"c)}
    End Sub

    ''' <summary>The platform exe for a version: the one whose path has the longest
    ''' common start with the variant folder.</summary>
    Private Shared Function PickPlatform(ByVal platforms As Dictionary(Of String, List(Of String)), ByVal versionText As String, ByVal variantFolder As String) As String
        Dim exes As List(Of String) = Nothing
        ' Only platforms with exactly the same version text qualify (case-insensitive key, no
        ' version parsing), so "2.9" and "2.9.0" do not meet.
        If Not platforms.TryGetValue(versionText, exes) OrElse exes.Count = 0 Then Return Nothing
        ' OrderByDescending is stable, so ties keep the first listed exe. For folder C:\A\Var\2.9,
        ' C:\A\Platform\2.9\Bin\x.exe shares "C:\A\" (5 characters) and
        ' D:\B\Platform\2.9\Bin\x.exe shares 0, so the first is chosen.
        Return exes.OrderByDescending(Function(exe) CommonPrefixLength(exe, variantFolder)).First()
    End Function

    ''' <summary>
    ''' Counts leading characters that are equal ignoring case, stopping at the end of the shorter
    ''' string; gives 0 when either string is empty.
    ''' </summary>
    Private Shared Function CommonPrefixLength(ByVal first As String, ByVal second As String) As Integer
        Dim i = 0
        While i < first.Length AndAlso i < second.Length AndAlso Char.ToLowerInvariant(first(i)) = Char.ToLowerInvariant(second(i))
            i += 1
        End While
        Return i
    End Function

    ''' <summary>Finds the EPLAN platforms and variants registered under
    ''' SOFTWARE\EPLAN\EPLAN W3, in the 64-bit and the 32-bit registry view.</summary>
    Private Shared Sub AddRegisteredEplan(ByVal platforms As Dictionary(Of String, List(Of String)), ByVal variants As Dictionary(Of String, EplanVariant))
        ' Both registry views are read. An entry already seen in the other view adds nothing when
        ' its exe path or variant key is already present.
        For Each view In {RegistryView.Registry64, RegistryView.Registry32}
            Try
                Using hive = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                    Using productsKey = hive.OpenSubKey("SOFTWARE\EPLAN\EPLAN W3")
                        ' Continue For inside the Using blocks leaves them first, so the opened
                        ' keys are still disposed.
                        If productsKey Is Nothing Then Continue For
                        For Each productName In productsKey.GetSubKeyNames()
                            Using productKey = productsKey.OpenSubKey(productName)
                                If productKey Is Nothing Then Continue For
                                For Each versionName In productKey.GetSubKeyNames()
                                    ' Root under <version>\SystemDirectories gives the install
                                    ' path; ReadRegistryText returns empty for a missing key or
                                    ' value.
                                    Dim root = ReadRegistryText(productKey, versionName & "\SystemDirectories", "Root")
                                    If root.Length = 0 Then Continue For 'registered, but not installed
                                    If String.Equals(productName, "Platform", StringComparison.OrdinalIgnoreCase) Then
                                        ' For the platform product the exe sits directly in Root,
                                        ' unlike the folder scan, where it sits under Bin.
                                        AddPlatform(platforms, versionName, Path.Combine(root, "EPLAN.exe"))
                                    ElseIf ReadRegistryText(productKey, versionName & "\InstallInfo\Properties", "ApplicationType") = "10" Then
                                        Dim name = ReadRegistryText(productKey, versionName & "\InstallInfo\Properties", "ApplicationName")
                                        ' The variant folder is the parent of Root. Trimming the
                                        ' trailing backslash first makes GetDirectoryName go up
                                        ' one level instead of returning Root itself.
                                        AddVariant(variants, If(name.Length > 0, name, productName), versionName,
                                                   Path.GetDirectoryName(root.TrimEnd("\"c)))
                                    End If
                                Next
                            End Using
                        Next
                    End Using
                End Using
            Catch
                'No access to this registry view.
            End Try
        Next
    End Sub

    ''' <summary>A value from a registry key, empty when missing.</summary>
    Private Shared Function ReadRegistryText(ByVal parent As RegistryKey, ByVal subKey As String, ByVal valueName As String) As String
        ' Missing values give the empty default. Convert.ToString with the invariant culture turns
        ' a numeric value such as a DWORD into its digits, so a comparison with "10" works for
        ' string and number values alike.
        Using key = parent.OpenSubKey(subKey)
            If key Is Nothing Then Return String.Empty
            Return Convert.ToString(key.GetValue(valueName, String.Empty), Globalization.CultureInfo.InvariantCulture).Trim()
        End Using
    End Function

    Private Shared Function ParseVersion(ByVal text As String) As System.Version
        ' Nothing as input also gives 0.0: TryParse fails, and ".0" does not parse either.
        Dim number As System.Version = Nothing
        ' Never Nothing: text that does not parse gives 0.0, which sorts last in the descending
        ' orders. A bare year such as "2024" has no dot, which TryParse refuses, so it is read as
        ' 2024.0.
        Return If(System.Version.TryParse(text, number) OrElse System.Version.TryParse(text & ".0", number), number, New System.Version(0, 0))
    End Function

    ''' <summary>
    ''' Detail for launcher items: "build " plus the file version, which AssignGrid parses for the
    ''' row. Without version info the fixed label parses to 0.0, and AssignGrid falls back to the
    ''' title.
    ''' </summary>
    Private Shared Function BuildDetail(ByVal exe As String) As String
        Dim version = FileVersionInfo.GetVersionInfo(exe).FileVersion
        Return If(String.IsNullOrEmpty(version), "EPLAN.exe", "build " & version)
    End Function

    ''' <summary>EPLAN Harness proD and Cable proD: the workstations found in the proD
    ''' folders under the EPLAN installations and through the uninstall registry.</summary>
    Public Shared Function ScanProD(ByVal folders As List(Of String)) As DashboardGroup
        ' Returns a group of its own; ScanEplan copies only its items into the grid.
        Dim proD As New DashboardGroup With {.Title = "EPLAN Harness / Cable proD"}
        'proD sits under each EPLAN installation (*\proD).
        Dim proDFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each folder In folders
            ' Each configured folder's proD subfolder holds one folder per workstation version.
            ' Trailing backslashes are trimmed so that a folder reached twice is kept once.
            For Each proDFolder In SafeGetDirectories(Path.Combine(folder, "proD"))
                proDFolders.Add(proDFolder.TrimEnd("\"c))
            Next
        Next
        'proD standalone (own package, not in the EPLAN folder): find through the uninstall registry.
        For Each installFolder In FindUninstallLocations("proD")
            proDFolders.Add(installFolder.TrimEnd("\"c))
        Next
        'Newest version first.
        Dim proDItems As New List(Of Tuple(Of System.Version, DashboardItem))
        For Each proDFolder In proDFolders
            Dim harnessExe = Path.Combine(proDFolder, "HStudio.exe")
            Dim cableExe = Path.Combine(proDFolder, "CStudio.exe")
            Dim libraryExe = Path.Combine(proDFolder, "HLibrary.exe")
            ' The Harness studio exe is preferred as the version source. A folder with neither
            ' studio exe is skipped, even when it holds the library exe.
            Dim studioExe = If(File.Exists(harnessExe), harnessExe, cableExe)
            If Not File.Exists(studioExe) Then Continue For
            Dim version = FileVersionInfo.GetVersionInfo(studioExe).FileVersion
            Dim versionNumber = ParseVersion(version)
            ' The label is the major version, e.g. 2025 for build 2025.0.3; with no usable version
            ' the folder name is used instead.
            Dim versionLabel = If(versionNumber.Major > 0, versionNumber.Major.ToString(), Path.GetFileName(proDFolder))
            Dim detail = If(String.IsNullOrEmpty(version), "proD", "build " & version)
            ' One folder can give up to four items: each studio present, plus a library item per
            ' studio when the library exe exists, started with /Harness or /Cable. All of them
            ' share the version and detail read from the preferred studio exe.
            If File.Exists(harnessExe) Then proDItems.Add(Tuple.Create(versionNumber, CreateProDItem("Harness proD Studio " & versionLabel, harnessExe, "/Harness", detail)))
            If File.Exists(harnessExe) AndAlso File.Exists(libraryExe) Then proDItems.Add(Tuple.Create(versionNumber, CreateProDItem("Harness proD Library " & versionLabel, libraryExe, "/Harness", detail)))
            If File.Exists(cableExe) Then proDItems.Add(Tuple.Create(versionNumber, CreateProDItem("Cable proD Studio " & versionLabel, cableExe, "/Cable", detail)))
            If File.Exists(cableExe) AndAlso File.Exists(libraryExe) Then proDItems.Add(Tuple.Create(versionNumber, CreateProDItem("Cable proD Library " & versionLabel, libraryExe, "/Cable", detail)))
        Next
        ' Newest version first, then title ignoring case.
        proD.Items.AddRange(proDItems.OrderByDescending(Function(entry) entry.Item1).ThenBy(Function(entry) entry.Item2.Title, StringComparer.OrdinalIgnoreCase).Select(Function(entry) entry.Item2))
        Return proD
    End Function

    ''' <summary>
    ''' The tooltip shows the quoted exe followed by its arguments, as on a command line.
    ''' </summary>
    Private Shared Function CreateProDItem(ByVal title As String, ByVal exe As String, ByVal arguments As String, ByVal detail As String) As DashboardItem
        Return New DashboardItem With {
            .Title = title,
            .Detail = detail,
            .Path = exe,
            .Arguments = arguments,
            .Kind = ItemKind.Eplan,
            .ToolTip = """" & exe & """ " & arguments
        }
    End Function

    ''' <summary>InstallLocation of the uninstall entries of one product; matched on
    ''' the display name and an existing folder (so also registry leftovers without
    ''' files drop out).</summary>
    Private Shared Function FindUninstallLocations(ByVal nameContains As String) As List(Of String)
        ' Locations found in both registry views are not de-duplicated here; ScanProD's HashSet
        ' does that.
        Dim locations As New List(Of String)
        For Each view In {RegistryView.Registry64, RegistryView.Registry32}
            Try
                Using hive = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                    Using uninstallRoot = hive.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
                        If uninstallRoot Is Nothing Then Continue For
                        For Each subKeyName In uninstallRoot.GetSubKeyNames()
                            Using key = uninstallRoot.OpenSubKey(subKeyName)
                                If key Is Nothing Then Continue For
                                Dim displayName = Convert.ToString(key.GetValue("DisplayName", String.Empty), Globalization.CultureInfo.InvariantCulture)
                                Dim installLocation = Convert.ToString(key.GetValue("InstallLocation", String.Empty), Globalization.CultureInfo.InvariantCulture)
                                ' The display name must contain both the fixed product word and
                                ' nameContains, ignoring case, and the location must exist, so
                                ' uninstall entries whose files are gone drop out.
                                If displayName.IndexOf("EPLAN", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                                   displayName.IndexOf(nameContains, StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                                   installLocation.Length > 0 AndAlso Directory.Exists(installLocation) Then
                                    locations.Add(installLocation)
                                End If
                            End Using
                        Next
                    End Using
                End Using
            Catch
                'No access to this registry view.
            End Try
        Next
        Return locations
    End Function

    ''' <summary>The shortcut groups: the root folder itself is the 'My shortcuts'
    ''' group (files only); every visible subfolder is a group of its own.</summary>
    Public Shared Function ScanShortcuts(ByVal root As String) As List(Of DashboardGroup)
        ' The root group is always first and always present, even when empty. It lists only files,
        ' while subfolder groups also list their own subfolders as folder items.
        Dim groups As New List(Of DashboardGroup)
        Dim direct As New DashboardGroup With {
            .Title = "My shortcuts",
            .IsUserGroup = True,
            .Folder = root
        }
        direct.EmptyText = "Drop files, folders or web links on this window, or click Add shortcut... Every subfolder of " & root & " becomes a group of its own."
        AddFiles(direct, root, includeFolders:=False)
        groups.Add(direct)
        ' Groups follow folder-name order, so a numeric prefix can set their order;
        ' DisplayGroupName removes the prefix only from the shown title.
        For Each folder In SafeGetDirectories(root).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
            If IsHidden(folder) Then Continue For
            Dim group As New DashboardGroup With {
                .Title = DisplayGroupName(Path.GetFileName(folder)),
                .IsUserGroup = True,
                .Folder = folder
            }
            group.EmptyText = "Empty group: drop files here or use Add shortcut... (" & folder & ")"
            AddFiles(group, folder, includeFolders:=True)
            groups.Add(group)
        Next
        Return groups
    End Function

    ''' <summary>The shown name of a group: a folder number prefix ("10. Draw"
    ''' becomes "Draw") only orders the list and does not belong in the name.</summary>
    Public Shared Function DisplayGroupName(ByVal folderName As String) As String
        ' The prefix needs digits followed by at least one space, dot, underscore or dash: "10.
        ' Draw" and "02_Tools" lose it, "2024" and "3D models" keep their names, and a name that
        ' is only a prefix, such as "10 - ", is returned unchanged.
        Dim name = Text.RegularExpressions.Regex.Replace(folderName, "^\d+[\s._-]+", String.Empty)
        Return If(name.Length > 0, name, folderName)
    End Function

    ''' <summary>
    ''' Subfolders come first, then files, each in name order ignoring case. Hidden or system
    ''' entries are left out, and subfolders are only listed, never entered.
    ''' </summary>
    Private Shared Sub AddFiles(ByVal group As DashboardGroup, ByVal folder As String, ByVal includeFolders As Boolean)
        If includeFolders Then
            For Each subFolder In SafeGetDirectories(folder).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
                If IsHidden(subFolder) Then Continue For
                group.Items.Add(New DashboardItem With {
                    .Title = Path.GetFileName(subFolder),
                    .Detail = "folder",
                    .Path = subFolder,
                    .Kind = ItemKind.Folder,
                    .ToolTip = subFolder
                })
            Next
        End If
        For Each filePath In SafeGetFiles(folder, "*").OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
            ' SkippedFileNames is lowercase, so the file name is lowercased before the lookup.
            If SkippedFileNames.Contains(Path.GetFileName(filePath).ToLowerInvariant()) OrElse IsHidden(filePath) Then Continue For
            group.Items.Add(CreateShortcutItem(filePath))
        Next
    End Sub

    Private Shared Function CreateShortcutItem(ByVal filePath As String) As DashboardItem
        ' The extension decides the item, ignoring case: .lnk resolves its target, .url reads its
        ' address, and anything else is shown as a plain file.
        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case ".lnk"
                Dim target = ShortcutFiles.GetLinkTarget(filePath)
                Dim item As New DashboardItem With {
                    .Path = filePath,
                    .Kind = ItemKind.Shortcut,
                    .ShortcutTarget = target,
                    .Title = Path.GetFileNameWithoutExtension(filePath),
                    .Detail = If(target.Length > 0, Path.GetFileName(target.TrimEnd("\"c)), "shortcut"),
                    .ToolTip = If(target.Length > 0, target, filePath),
                    .Warning = target.Length > 0 AndAlso Not File.Exists(target) AndAlso Not Directory.Exists(target)
                }
                ' An empty target is not flagged; only a non-empty target that exists neither as a
                ' file nor as a folder counts as missing.
                If item.Warning Then
                    item.Detail = "target missing"
                ElseIf target.Length > 0 Then
                    ' The When filter catches only the listed exception types, including the
                    ' InvalidDataException GetEplanShortcutDetail throws for a missing version;
                    ' any other exception propagates.
                    Try
                        Dim eplanDetail = GetEplanShortcutDetail(target)
                        If eplanDetail.Length > 0 Then item.Detail = eplanDetail
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse
                                                TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ComponentModel.Win32Exception OrElse
                                                TypeOf ex Is Security.SecurityException
                        ' A read failure still yields an item, marked with Warning and with the
                        ' reason appended to the tooltip.
                        item.Detail = "version unavailable"
                        item.Warning = True
                        item.ToolTip &= Environment.NewLine & "Could not read the EPLAN version: " & ex.Message
                    End Try
                End If
                Return item
            Case ".url"
                ' The address goes only into the tooltip; Path stays the .url file itself.
                Dim url = ShortcutFiles.GetUrl(filePath)
                Return New DashboardItem With {
                    .Path = filePath,
                    .Kind = ItemKind.Shortcut,
                    .Title = Path.GetFileNameWithoutExtension(filePath),
                    .Detail = "web link",
                    .ToolTip = If(url.Length > 0, url, filePath)
                }
            Case Else
                ' Detail is the upper-cased extension without its dot, so "report.pdf" gives "PDF
                ' file"; a file without an extension gives "file".
                Return New DashboardItem With {
                    .Path = filePath,
                    .Kind = ItemKind.Shortcut,
                    .Title = Path.GetFileName(filePath),
                    .Detail = If(Path.GetExtension(filePath).Length > 1, Path.GetExtension(filePath).Substring(1).ToUpperInvariant() & " file", "file"),
                    .ToolTip = filePath
                }
        End Select
    End Function

    ''' <summary>The product and version of an EPLAN link target for the title, for
    ''' example "EPLAN 2.10", "Harness 2025", "proD Library 2025".</summary>
    Private Shared Function GetEplanShortcutDetail(ByVal target As String) As String
        Dim product As String
        ' Matches the target's file name ignoring case. Any other exe returns empty, so the caller
        ' keeps the target's file name as the detail.
        Select Case Path.GetFileName(target).ToLowerInvariant()
            Case "eplan.exe" : product = "EPLAN"
            Case "hstudio.exe" : product = "Harness"
            Case "cstudio.exe" : product = "Cable"
            Case "hlibrary.exe" : product = "proD Library"
            Case Else : Return String.Empty
        End Select
        Dim version = FileVersionInfo.GetVersionInfo(target)
        ' A file without a positive major version throws instead of returning empty, so that
        ' CreateShortcutItem marks the item as unreadable.
        If version.FileMajorPart <= 0 Then Throw New InvalidDataException("No version information in " & target)
        Dim versionText = version.FileMajorPart.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Year versions show only the major; older ones add the minor as a separate number: 2025.0
        ' gives "2025" and 2.10 gives "2.10".
        If version.FileMajorPart < 1000 Then
            versionText &= "." & version.FileMinorPart.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return product & " " & versionText
    End Function

    Private Shared Function IsHidden(ByVal path As String) As Boolean
        Try
            ' Any failure to read attributes counts as hidden, so entries that vanish or cannot be
            ' read are left out of the shortcut groups.
            Return (File.GetAttributes(path) And (FileAttributes.Hidden Or FileAttributes.System)) <> 0
        Catch
            Return True
        End Try
    End Function
    ''' <summary>
    ''' A missing folder and any listing error both give an empty array, so callers can loop without
    ''' checks.
    ''' </summary>
    Private Shared Function SafeGetFiles(ByVal folder As String, ByVal pattern As String) As String()
        Try
            If Directory.Exists(folder) Then Return Directory.GetFiles(folder, pattern)
        Catch
        End Try
        Return {}
    End Function
    Private Shared Function SafeGetDirectories(ByVal folder As String) As String()
        Try
            If Directory.Exists(folder) Then Return Directory.GetDirectories(folder)
        Catch
        End Try
        Return {}
    End Function
    ''' <summary>Like SafeGetFiles, recursive, but obvious non-distribution content
    ''' (build intermediates, archives, releases, version control) is skipped: programs
    ''' without a release are found through their build in the bin folder.</summary>
    Private Shared Function SafeGetFilesRecursive(ByVal folder As String, ByVal pattern As String) As List(Of String)
        ' This folder's files come before those of its subfolders, depth-first in GetDirectories
        ' order. Skip names are compared lowercased, so "Obj" or "Releases" are skipped too.
        Dim files As New List(Of String)(SafeGetFiles(folder, pattern))
        For Each subFolder In SafeGetDirectories(folder)
            Dim name = Path.GetFileName(subFolder).ToLowerInvariant()
            If name = "obj" OrElse name = "_archive" OrElse name = "releases" OrElse name = "node_modules" OrElse name = ".git" OrElse name = ".vs" Then Continue For
            files.AddRange(SafeGetFilesRecursive(subFolder, pattern))
        Next
        Return files
    End Function
End Class

End Namespace
