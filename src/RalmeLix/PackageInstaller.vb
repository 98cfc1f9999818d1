Namespace RalmeLix
    ''' <summary>
    '''     Unpacks a package zip into a program folder and tracks the installed
    '''     version through the manifest file zenvinor-package.ini in that folder.
    ''' </summary>
    Public NotInheritable Class PackageInstaller
        ''' <summary>
        ''' The name is matched case-insensitively wherever it is looked up in a zip.
        ''' </summary>
        Public Const ManifestName As String = "zenvinor-package.ini"

        ' A folder starting with an underscore is not treated as a program
        ' folder. _Staging and _Previous end up directly below the install
        ' folder, so no underscore folder may share its name with a program.
        Private Const StagingFolderName As String = "_Staging"
        ''' <summary>
        ''' Backup folders below it are named
        ''' &lt;folder&gt;_&lt;version&gt;_&lt;yyyyMMdd-HHmmss&gt;.
        ''' </summary>
        Private Const PreviousFolderName As String = "_Previous"

        ' Deployment configuration in a program folder; it is carried over from
        ' the previous version so the download configuration survives a version
        ' replacement.
        Private Const DeploymentConfigName As String = "lifecycle.config"

        ' Type=EplanScript in zenvinor-package.ini marks a zip that holds only one
        ' EPLAN script for one user; it is installed per user into the script
        ' root below, never to the install folder with the elevated helper.
        Public Const ScriptType As String = "EplanScript"

        ' Next to that marker the installed script folder holds the package's
        ' files list, one relative path per line: read back at uninstall, so a
        ' changed script setup is not left behind.
        Public Const ScriptFilesListName As String = "zenvinor-package.files"

        ' Setup files in the package root that are not counted as script files:
        ' manifest, files list, installer script and read me.
        Private Shared ReadOnly ScriptSetupFiles As String() =
            {ManifestName, ScriptFilesListName, "Install.cmd", "READ ME.txt"}

        ' Type=LicensedModule in zenvinor-package.ini marks a zip that holds a
        ' ZenviNor licensed module for EPLAN: the installer puts it into
        ' <AppData>\ZenviNor\Modules\<Program>\ for the ZenviNor Licensed Loader,
        ' which checks the license and loads the module into EPLAN. Signed
        ' activation files travel in the zip or come as single files; both land
        ' in the module folder.
        Public Const ModuleType As String = "LicensedModule"

        ' The modules sit in a subfolder of the script root, apart from the
        ' script folders.
        Public Const ModuleFolderName As String = "Modules"

        ' The signed package (.kds) holds one module and its license:
        '   line 1 magic, line 2 base64url payload incl. license block, line 3
        '   base64url signature. Unsigned packages are no longer accepted. A
        ' signed status file (.signed) is an activation or a blacklist
        ' (revocation); the installer puts it next to the module without
        ' crypto -- the loader checks the license.
        Private Const SignedPackageMagic As String = "ZENVINOR-EPLAN-SIGNED-PACKAGE-V2"
        Private Const SignedStatusMagic As String = "ZENVINOR-EPLAN-SIGNED-STATUS-V1"

        ''' <summary>
        ''' The class has only shared members, so no instances are made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        '''     Default install folder for a program for the logged-in user; this
        '''     location needs no administrator rights.
        ''' </summary>
        Public Shared Function DefaultInstallFolder() As String
            Return System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Programs", "ZenviNor")
        End Function

        ''' <summary>
        '''     Legacy install folder below ProgramFiles.
        ''' </summary>
        Public Shared Function LegacyInstallFolder() As String
            Return System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                "ZenviNor")
        End Function

        ''' <summary>
        '''     True when the current account can write below the install folder,
        '''     without UAC elevation.
        ''' </summary>
        Public Shared Function CanWrite(ByVal installFolder As String) As Boolean
            Try
                ' CreateDirectory also creates a missing install folder, so a successful probe
                ' leaves the folder in place.
                System.IO.Directory.CreateDirectory(installFolder)
                ' A GUID in the probe name avoids clashing with another run or an existing file.
                Dim probe As String = System.IO.Path.Combine(
                    installFolder, ".write_test_" & Guid.NewGuid().ToString("N"))
                System.IO.File.WriteAllText(probe, String.Empty)
                System.IO.File.Delete(probe)
                Return True
            Catch
                ' Any failure, including a missing drive, reads as not writable.
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Analyzes a package zip without changing the file system. Returns a
        '''     description per program for each program root (exe in the package
        '''     root, or per folder); some packages hold several roots.
        ''' </summary>
        Public Shared Function Analyze(ByVal zipPath As String,
                                       ByVal installFolder As String) As List(Of PackageInfo)

            Return Analyze(zipPath, installFolder, DefaultScriptRoot())
        End Function

        ''' <summary>
        '''     Like Analyze, with a script root: EPLAN scripts are addressed to
        '''     the per-user script root.
        ''' </summary>
        Public Shared Function Analyze(ByVal zipPath As String,
                                       ByVal installFolder As String,
                                       ByVal scriptRoot As String) As List(Of PackageInfo)

            Dim packages As List(Of PackageInfo) = New List(Of PackageInfo)
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipPath)
                Dim files As List(Of System.IO.Compression.ZipArchiveEntry) =
                    archive.Entries.Where(Function(entry) entry.Name.Length > 0).ToList()

                ' Only folder entries, or no entries at all, count as empty.
                If files.Count = 0 Then Throw New InvalidOperationException("The zip is empty: " & zipPath)

                ' One zip can hold one program in the package root or several
                ' programs in subfolders.
                Dim rootPrefix As String = CommonRoot(files.Select(Function(entry) entry.FullName.Replace("\"c, "/"c)).ToList())

                ' Manifest files anywhere in the zip.
                Dim inis As List(Of System.IO.Compression.ZipArchiveEntry) =
                    files.Where(Function(entry) String.Equals(entry.Name, ManifestName, StringComparison.OrdinalIgnoreCase)).ToList()

                ' Program roots: each folder holding an ini; else the common root
                ' when it holds an exe; else each direct subfolder holding an exe.
                Dim roots As List(Of String) = New List(Of String)()
                If inis.Count > 0 Then
                    ' Every folder holding a manifest becomes a root, even one without an exe;
                    ' ReadPackage then decides whether it has a usable exe. Once any manifest
                    ' exists, folders holding only exes are not roots.
                    roots.AddRange(inis.Select(Function(entry) FolderOf(entry.FullName)))
                ElseIf files.Any(Function(entry) IsExe(entry) AndAlso FolderOf(entry.FullName) = rootPrefix) Then
                    roots.Add(rootPrefix)
                Else
                    ' Only folders exactly one level below the common root count. With an empty
                    ' root, A/a.exe and B/b.exe give roots A/ and B/, while A/bin/c.exe is not a
                    ' root. Distinct keeps one root for a folder with several exes.
                    roots.AddRange(files.FindAll(Function(entry) IsExe(entry) AndAlso
                        FolderOf(entry.FullName).Length > rootPrefix.Length _
                        AndAlso FolderOf(entry.FullName).Substring(rootPrefix.Length).TrimEnd("/"c).
                        IndexOf("/"c) < 0).
                        Select(Function(entry) FolderOf(entry.FullName)).Distinct())
                End If

                If roots.Count = 0 Then
                    Throw New InvalidOperationException("No ZenviNor program (.exe) found in " &
                        System.IO.Path.GetFileName(zipPath) &
                        ". A package holds the program files (exe) at its root, or one folder per " &
                        "program. An EPLAN script package needs zenvinor-package.ini with " &
                        "Type=EplanScript (RalmeLix 1.7.0 or newer).")
                End If

                ' Distinct here is case-sensitive; repeated targets are caught after the loop.
                For Each prefix As String In roots.Distinct()
                    packages.Add(ReadPackage(archive, files, prefix, zipPath, installFolder, scriptRoot))
                Next
            End Using

            ' No two ways to install the same folder in one zip.
            Dim duplicate As String = String.Join(", ", packages.GroupBy(Function(package) package.TargetFolder, StringComparer.OrdinalIgnoreCase).
                Where(Function(group) group.Count() > 1).Select(Function(group) group.First().Program))
            If duplicate.Length > 0 Then
                Throw New InvalidOperationException("The zip contains the same program more than once: " & duplicate)
            End If
            Return packages
        End Function

        ' Analyzes one program root (prefix plus relative paths below).
        Private Shared Function ReadPackage(ByVal archive As System.IO.Compression.ZipArchive,
                                            ByVal files As List(Of System.IO.Compression.ZipArchiveEntry),
                                            ByVal prefix As String,
                                            ByVal zipPath As String,
                                            ByVal installFolder As String,
                                            ByVal scriptRoot As String) As PackageInfo

            Dim package As PackageInfo = New PackageInfo() With {.ZipPrefix = prefix}

            ' The manifest counts only when it sits directly in the root folder, not deeper.
            Dim ini As System.IO.Compression.ZipArchiveEntry =
                files.FirstOrDefault(Function(entry) String.Equals(entry.FullName.Replace("\"c, "/"c), prefix & ManifestName, StringComparison.OrdinalIgnoreCase))
            Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            If ini IsNot Nothing Then
                Using reader As System.IO.StreamReader = New System.IO.StreamReader(ini.Open())
                    values = ParseIni(reader.ReadToEnd())
                    values.TryGetValue("program", package.Program)
                    values.TryGetValue("version", package.Version)
                    values.TryGetValue("exe", package.Exe)
                End Using
            End If

            ' EPLAN script packages carry no program exe.
            Dim packageType As String = Nothing
            values.TryGetValue("type", packageType)
            ' Scripts branch off before the exe logic because they carry no exe; everything below
            ' applies to programs only.
            If String.Equals((If(packageType, String.Empty)).Trim(), ScriptType, StringComparison.OrdinalIgnoreCase) Then
                Return ReadScriptPackage(files, package, values, zipPath, scriptRoot)
            End If

            package.Program = (If(package.Program, String.Empty)).Trim()
            package.Version = (If(package.Version, String.Empty)).Trim()
            package.Exe = (If(package.Exe, String.Empty)).Trim()

            Dim programExes As List(Of System.IO.Compression.ZipArchiveEntry) =
                files.Where(Function(entry) IsExe(entry) AndAlso FolderOf(entry.FullName) = prefix).ToList()
            Dim zipBase As String = System.IO.Path.GetFileNameWithoutExtension(zipPath)
            Dim folderBase As String = prefix.TrimEnd("/"c)
            folderBase = folderBase.Substring(folderBase.LastIndexOf("/"c) + 1)

            ' Without an Exe name one of the folder's exes is chosen: the one
            ' whose name matches the program name, else the largest.
            If package.Exe.Length = 0 Then
                If programExes.Count = 0 Then
                    Throw New InvalidOperationException("No .exe in the package folder '" & prefix &
                        "' of " & System.IO.Path.GetFileName(zipPath))
                End If
                ' Normalize keeps letters and digits in lower case, so a program E-Projekt matches
                ' E_Projekt.exe (both give eprojekt). The name comes from Program=, else the root
                ' folder name, else the zip file name.
                Dim baseName As String = Normalize(If(package.Program.Length > 0, package.Program,
                    (If(folderBase.Length > 0, folderBase, zipBase))))
                Dim chosen As System.IO.Compression.ZipArchiveEntry = programExes.FirstOrDefault(Function(entry) Normalize(System.IO.Path.GetFileNameWithoutExtension(entry.Name)) = baseName)
                ' Without a name match the exe with the largest uncompressed size is taken.
                package.Exe = (If(chosen, programExes.OrderByDescending(Function(entry) entry.Length).First())).Name
            End If

            ' The program's exe holds the version and name.
            Dim exeEntry As System.IO.Compression.ZipArchiveEntry =
                files.FirstOrDefault(Function(entry) String.Equals(entry.FullName.Replace("\"c, "/"c),
                    prefix & package.Exe.Replace("\"c, "/"c),
                    StringComparison.OrdinalIgnoreCase))
            ' Exe= may name a path below the root; its backslashes were turned into zip slashes
            ' for the lookup.
            If exeEntry Is Nothing Then
                Throw New InvalidOperationException("The exe '" & package.Exe &
                    "' named in zenvinor-package.ini is not in the package (" & prefix & ").")
            End If
            ' The exe is extracted to read its version resource only when Program= or Version= is
            ' missing.
            If package.Program.Length = 0 OrElse package.Version.Length = 0 Then
                Dim versionInfo As System.Diagnostics.FileVersionInfo = ReadVersionInfo(exeEntry)
                If package.Program.Length = 0 AndAlso versionInfo IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(versionInfo.ProductName) Then
                    package.Program = versionInfo.ProductName.Trim()
                End If
                If package.Version.Length = 0 AndAlso versionInfo IsNot Nothing Then
                    ' FileVersion, not ProductVersion, sets the version; ShortVersion brings it to
                    ' three parts.
                    package.Version = ShortVersion(versionInfo.FileVersion)
                End If
            End If

            ' Fall back to the folder name and the zip name when neither
            ' zenvinor-package.ini nor the exe name a program.
            ' Version from the zip name, when zenvinor-package.ini and the exe
            ' name no version, for example ZenviNor_E-Projekt_5.0.0.zip.
            Dim fallback As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
                zipBase, "^(?<name>.*?)[\s_-]+v?(?<version>\d+(\.\d+)+)$")
            ' The name group is lazy and the separator needs at least one space, underscore or
            ' hyphen. So ZenviNor_E-Projekt_5.0.0 splits into ZenviNor_E-Projekt and 5.0.0, and
            ' Tool-v1.2 into Tool and 1.2. Tool_5 does not match, because the version needs a dot.
            If package.Program.Length = 0 Then
                ' The root folder name is preferred over the zip name; folderBase is empty only
                ' for a package at the zip root.
                package.Program = (If(folderBase.Length > 0, folderBase,
                    If(fallback.Success, fallback.Groups("name").Value, zipBase))).Trim()
            End If
            If package.Version.Length = 0 Then
                ' 0.0.0 marks a package with no version anywhere.
                package.Version = If(fallback.Success, fallback.Groups("version").Value, "0.0.0")
            End If

            package.TargetFolder = System.IO.Path.Combine(installFolder, SafeFolderName(package.Program))
            ' Empty means the target folder does not exist, and unknown means it exists without a
            ' manifest version. The messages print (new) only for the empty case.
            package.InstalledVersion = ReadInstalledVersion(package.TargetFolder)
            Return package
        End Function

        ' Extracts only the exe of the package into the temp folder and reads
        ' its version resource.
        Private Shared Function ReadVersionInfo(ByVal exeEntry As System.IO.Compression.ZipArchiveEntry) As System.Diagnostics.FileVersionInfo
            ' The unique temp name keeps the .exe extension; the file is deleted in Finally even
            ' when reading fails.
            Dim temp As String = System.IO.Path.Combine(
                System.IO.Path.GetTempPath(), "RalmeLix_" & Guid.NewGuid().ToString("N") & ".exe")
            Try
                System.IO.Compression.ZipFileExtensions.ExtractToFile(exeEntry, temp, True)
                Return System.Diagnostics.FileVersionInfo.GetVersionInfo(temp)
            Catch
                ' Any failure yields Nothing, and the caller then keeps the folder and zip name
                ' fallbacks.
                Return Nothing
            Finally
                Try
                    System.IO.File.Delete(temp)
                Catch
                End Try
            End Try
        End Function

        ''' <summary>
        '''     Unpacks the zip below the install folder and records the manifest
        '''     file for every contained program. Returns a description per
        '''     program.
        ''' </summary>
        Public Shared Function Install(ByVal zipPath As String, ByVal installFolder As String) As List(Of String)
            Dim messages As List(Of String) = New List(Of String)()
            Dim packages As List(Of PackageInfo) = Analyze(zipPath, installFolder)

            ' Install is also what the elevated helper runs. Scripts belong to the per-user script
            ' root, so they are refused here.
            If packages.Any(Function(package) package.IsScript) Then
                Throw New InvalidOperationException(System.IO.Path.GetFileName(zipPath) &
                    " contains an EPLAN script; scripts are installed per user from the dashboard window.")
            End If

            ' Staging lies below the install folder, so the later Directory.Move into the target
            ' stays on one volume; Directory.Move cannot move across volumes. Each run gets its
            ' own GUID folder.
            Dim staging As String = System.IO.Path.Combine(installFolder, StagingFolderName, Guid.NewGuid().ToString("N"))

            Try
                Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipPath)
                    For index As Integer = 0 To packages.Count - 1
                        Dim package As PackageInfo = packages(index)
                        ' One numbered subfolder per program keeps several programs of one zip
                        ' apart.
                        Dim stageFolder As String = System.IO.Path.Combine(staging, index.ToString())

                        Extract(archive, package.ZipPrefix, stageFolder)
                        ' The manifest is written into the staged copy, so it arrives together
                        ' with the files in a single folder move.
                        WriteManifest(stageFolder, package, zipPath)
                        ' Each program is swapped in on its own, so when a later program fails,
                        ' earlier ones of the same zip stay installed.
                        ReplaceFolder(stageFolder, package)
                        messages.Add(package.Program & " " & package.Version &
                            If(package.InstalledVersion.Length > 0, " (was " & package.InstalledVersion & ")", " (new)") &
                            " -> " & package.TargetFolder)
                    Next
                End Using
            Finally
                DeleteQuietly(staging)
                ' The shared _Staging folder is removed only when empty, so another run's folder
                ' is left alone.
                DeleteQuietly(System.IO.Path.Combine(installFolder, StagingFolderName), onlyWhenEmpty:=True)
            End Try

            Return messages
        End Function

        ''' <summary>
        '''     Removes a program; the folder is first moved into the staging
        '''     folder, which fails while a program keeps files open in it.
        ''' </summary>
        Public Shared Function Uninstall(ByVal programFolder As String,
                                         ByVal installFolder As String) As List(Of String)

            ' The manifest check keeps this from removing a folder the installer did not create.
            If Not System.IO.File.Exists(System.IO.Path.Combine(programFolder, ManifestName)) Then
                Throw New InvalidOperationException("Not a program installed by the RalmeLix (no zenvinor-package.ini): " & programFolder)
            End If

            ' An EPLAN script is cleared per user; programs in the install
            ' folder are moved out below.
            If IsScriptFolder(programFolder) Then
                Return UninstallScript(programFolder, installFolder)
            End If

            ' Moving the folder out first makes removal all or nothing. The move fails as a whole
            ' while files are in use, whereas a recursive delete could stop halfway.
            Dim target As String = System.IO.Path.Combine(installFolder, StagingFolderName, "remove_" & Guid.NewGuid().ToString("N"))
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target))
            ' The folder name stands in as the program name in the in-use message.
            MoveInUseAware(programFolder, target, System.IO.Path.GetFileName(programFolder))
            ' After the move the files are gone from the program path, so a failed delete only
            ' leaves debris in _Staging.
            DeleteQuietly(target)
            DeleteQuietly(System.IO.Path.Combine(installFolder, StagingFolderName), onlyWhenEmpty:=True)
            ' All backups of this program in _Previous go as well.
            DeletePrevious(installFolder, System.IO.Path.GetFileName(programFolder))

            Return New List(Of String) From {"Removed: " & programFolder}
        End Function

        ' Extracts entries below the prefix into the destination folder; the
        ' destination is checked against zip slip.
        Private Shared Sub Extract(ByVal archive As System.IO.Compression.ZipArchive,
                                   ByVal prefix As String, ByVal destination As String)
            ' The trailing backslash makes the StartsWith check below exact: without it,
            ' C:\x\stage would also accept C:\x\stage2\file.
            Dim destinationRoot As String = System.IO.Path.GetFullPath(destination).TrimEnd("\"c) & "\"
            System.IO.Directory.CreateDirectory(destinationRoot)

            For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                Dim relative As String = entry.FullName.Replace("\"c, "/"c)
                ' Folder entries (empty Name) are skipped, and folders are created from the file
                ' paths instead. The prefix test is case-insensitive.
                If entry.Name.Length = 0 OrElse Not relative.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Continue For

                ' GetFullPath resolves . and .. segments, so an entry like ../../a.dll ends
                ' outside destinationRoot and is refused before it is written. A rooted entry name
                ' is returned unchanged by Path.Combine, so it is caught by the same test.
                Dim target As String = System.IO.Path.GetFullPath(
                    System.IO.Path.Combine(destinationRoot, relative.Substring(prefix.Length).Replace("/"c, "\"c)))
                If Not target.StartsWith(destinationRoot, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("The zip contains an unsafe path and is not installed: " & entry.FullName)
                End If
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target))
                ' Overwrite is on, so when the zip holds the same path twice the later entry wins.
                System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, target, True)
            Next
        End Sub

        ' The manifest file zenvinor-package.ini is the handshake between the
        ' dashboard and a later installation.
        Private Shared Sub WriteManifest(ByVal folder As String, ByVal package As PackageInfo,
                                         ByVal zipPath As String)
            Dim lines As List(Of String) = New List(Of String)()
            lines.Add("; Installed by the RalmeLix. Program folder: " & package.TargetFolder)
            lines.Add("Program=" & package.Program)
            lines.Add("Version=" & package.Version)
            lines.Add("Exe=" & package.Exe)
            lines.Add("InstalledAt=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            lines.Add("Package=" & System.IO.Path.GetFileName(zipPath))

            System.IO.File.WriteAllLines(System.IO.Path.Combine(folder, ManifestName), lines.ToArray(), New System.Text.UTF8Encoding(False))
        End Sub

        ' Replaces the target folder with the staging folder; the old folder
        ' moves into _Previous and comes back when the replacement fails.
        Private Shared Sub ReplaceFolder(ByVal staging As String, ByVal package As PackageInfo)
            Dim parent As String = System.IO.Path.GetDirectoryName(package.TargetFolder)
            Dim folderName As String = System.IO.Path.GetFileName(package.TargetFolder)
            Dim previousFolder As String = Nothing

            If System.IO.Directory.Exists(package.TargetFolder) Then
                Dim previousParent As String = System.IO.Path.Combine(parent, PreviousFolderName)
                System.IO.Directory.CreateDirectory(previousParent)

                Dim versionMarker As String = If(package.InstalledVersion.Length > 0, package.InstalledVersion, "unknown")
                ' The backup name is <folder>_<version>_<yyyyMMdd-HHmmss>, which the <folder>_*
                ' pattern of DeletePrevious finds again.
                previousFolder = System.IO.Path.Combine(previousParent, folderName & "_" & SafeFolderName(versionMarker) & "_" & DateTime.Now.ToString("yyyyMMdd-HHmmss"))
                ' The old folder is moved, not copied, so a running program stops the update
                ' before anything has changed.
                MoveInUseAware(package.TargetFolder, previousFolder, package.Program)
            End If

            Try
                ' If the staged folder cannot be moved in, the old version is moved back. This
                ' happens only when nothing occupies the target path, and the original exception
                ' is rethrown either way.
                System.IO.Directory.Move(staging, package.TargetFolder)
            Catch
                If previousFolder IsNot Nothing AndAlso Not System.IO.Directory.Exists(package.TargetFolder) Then
                    System.IO.Directory.Move(previousFolder, package.TargetFolder)
                End If
                Throw
            End Try

            ' The previous folder keeps the deployment configuration; carrying it
            ' over means the download configuration survives a version
            ' replacement.
            If previousFolder IsNot Nothing Then
                ' The config is copied before DeletePrevious runs, while the backup still exists.
                CarryOverDeploymentConfig(previousFolder, package.TargetFolder)
            End If

            If previousFolder IsNot Nothing Then
                ' The backup just made is kept as the rollback copy; older backups of the same
                ' folder are deleted.
                DeletePrevious(parent, folderName, previousFolder)
            End If
        End Sub

        ' Copies lifecycle.config from _Previous into the fresh target folder,
        ' if the target folder does not bring its own.
        Private Shared Sub CarryOverDeploymentConfig(ByVal previousFolder As String, ByVal targetFolder As String)
            Dim previousConfig As String = System.IO.Path.Combine(previousFolder, DeploymentConfigName)
            Dim targetConfig As String = System.IO.Path.Combine(targetFolder, DeploymentConfigName)
            ' A config in the new package wins over the old one. Copy failures are swallowed, so
            ' the update still counts as done without the old config.
            If System.IO.File.Exists(previousConfig) AndAlso Not System.IO.File.Exists(targetConfig) Then
                Try
                    System.IO.File.Copy(previousConfig, targetConfig, False)
                Catch ex As System.IO.IOException
                Catch ex As System.UnauthorizedAccessException
                End Try
            End If
        End Sub

        ' Moves a folder unless a running program or a locked exe or library
        ' holds it; the blockers are named in the error message.
        Private Shared Sub MoveInUseAware(ByVal source As String, ByVal destination As String,
                                          ByVal program As String)
            ' Running processes are checked first, then exe and dll files that cannot be opened
            ' exclusively. Both lists go into one message so the user sees every blocker at once.
            Dim blockers As List(Of String) = New List(Of String)(FindRunningPrograms(source))
            blockers.AddRange(FindLockedFiles(source).Where(Function(name) Not blockers.Contains(name)))
            If blockers.Count > 0 Then
                Throw New InvalidOperationException(program & " is in use, so it was not changed." & Environment.NewLine &
                    "In use: " & String.Join(", ", blockers) & Environment.NewLine &
                    "Close the program (or stop its Windows service / scheduled task) and try again." & Environment.NewLine & source)
            End If

            Try
                ' The checks above cover only exes and libraries. Any other open handle, such as a
                ' document or an Explorer window, surfaces here as an IOException.
                System.IO.Directory.Move(source, destination)
            Catch ex As System.IO.IOException
                Throw New InvalidOperationException(program & " is in use or locked (e.g. an Explorer window or a virus scanner), so it was not changed." & Environment.NewLine &
                    "Close what uses it and try again." & Environment.NewLine & source & Environment.NewLine & ex.Message, ex)
            Catch ex As UnauthorizedAccessException
                Throw New InvalidOperationException(program & " is in use or locked (e.g. an Explorer window or a virus scanner), so it was not changed." & Environment.NewLine &
                    "Close what uses it and try again." & Environment.NewLine & source & Environment.NewLine & ex.Message, ex)
            End Try
        End Sub

        ' Checks which exes and libraries of the folder cannot be opened for
        ' exclusive writing, for example because a program holds them.
        Private Shared Function FindLockedFiles(ByVal folder As String) As List(Of String)
            Dim locked As List(Of String) = New List(Of String)()

            For Each file As String In System.IO.Directory.EnumerateFiles(folder, "*.*", System.IO.SearchOption.AllDirectories)
                Dim extension As String = System.IO.Path.GetExtension(file).ToLowerInvariant()
                If extension <> ".exe" AndAlso extension <> ".dll" Then Continue For
                Try
                    ' Opening with FileShare.None fails with an IOException while any other handle
                    ' is open. An UnauthorizedAccessException (read-only file or missing rights)
                    ' is not counted as a lock here.
                    Using stream As System.IO.FileStream = New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                    End Using
                Catch ex As System.IO.IOException
                    locked.Add(System.IO.Path.GetFileName(file))
                Catch ex As UnauthorizedAccessException
                End Try
            Next

            Return locked
        End Function

        ' All running processes whose main module lies below the folder.
        Private Shared Function FindRunningPrograms(ByVal folder As String) As List(Of String)
            Dim running As List(Of String) = New List(Of String)()
            ' The trailing backslash keeps C:\x\Tool from matching a process in C:\x\Tool2.
            Dim folderPrefix As String = System.IO.Path.GetFullPath(folder).TrimEnd("\"c) & "\"

            For Each process As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                Try
                    ' MainModule throws for processes this account cannot inspect; those are
                    ' skipped, so only visible processes are reported.
                    If process.MainModule.FileName.StartsWith(folderPrefix, StringComparison.OrdinalIgnoreCase) Then
                        running.Add(process.ProcessName & " (PID " & process.Id.ToString() & ")")
                    End If
                Catch
                End Try
            Next

            Return running
        End Function

        ' Deletes old folder versions below the ...\_Previous parent folder.
        ' If keep is given, that folder stays untouched.
        Private Shared Sub DeletePrevious(ByVal installFolder As String, ByVal folderName As String, Optional ByVal keep As String = Nothing)
            Dim previousParent As String = System.IO.Path.Combine(installFolder, PreviousFolderName)
            If System.IO.Directory.Exists(previousParent) Then
                ' Backups of this folder name match the <folder>_* pattern; one that also matches
                ' another folder here, such as <folder>_Pro, is that folder's backup and stays.
                Dim others As String() = System.IO.Directory.GetDirectories(installFolder, folderName & "_*")
                For Each stale As String In System.IO.Directory.GetDirectories(previousParent, folderName & "_*")
                    If others.Any(Function(other) System.IO.Path.GetFileName(stale).StartsWith(System.IO.Path.GetFileName(other) & "_", StringComparison.OrdinalIgnoreCase)) Then Continue For
                    If keep Is Nothing OrElse Not String.Equals(stale, keep, StringComparison.OrdinalIgnoreCase) Then
                        DeleteQuietly(stale)
                    End If
                Next

                ' The _Previous folder itself goes only when no backup of any program is left.
                DeleteQuietly(previousParent, onlyWhenEmpty:=True)
            End If
        End Sub

        ' ---------------------------------------------------------------------
        ' EPLAN script packages (Type=EplanScript): one zip per script, no
        ' program exe. They are installed per user into the script root, never
        ' to the install folder with the elevated helper. Only the package
        ' files are replaced; other files in the script folder stay.
        ' ---------------------------------------------------------------------

        ' Per-user script root below the roaming AppData, which needs no
        ' administrator rights. The licensed modules live below it, too.
        Public Shared Function DefaultScriptRoot() As String
            Return System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenviNor")
        End Function

        ' A folder is a script folder when its zenvinor-package.ini marks the
        ' EplanScript type; installed scripts are cleared per user, not by the
        ' elevated helper.
        Public Shared Function IsScriptFolder(ByVal folder As String) As Boolean
            Dim iniPath As String = System.IO.Path.Combine(folder, ManifestName)
            If Not System.IO.File.Exists(iniPath) Then Return False

            Dim packageType As String = Nothing
            ParseIni(System.IO.File.ReadAllText(iniPath)).TryGetValue("type", packageType)
            Return String.Equals((If(packageType, String.Empty)).Trim(), ScriptType, StringComparison.OrdinalIgnoreCase)
        End Function

        ' Reads the package properties of an EPLAN script zip. Name, folder and
        ' script file come from Program=, Folder= and Script= in
        ' zenvinor-package.ini; a zip without Program= or Script= is rejected.
        Private Shared Function ReadScriptPackage(ByVal files As List(Of System.IO.Compression.ZipArchiveEntry),
                                                  ByVal package As PackageInfo,
                                                  ByVal values As Dictionary(Of String, String),
                                                  ByVal zipPath As String,
                                                  ByVal scriptRoot As String) As PackageInfo

            Dim zipBase As String = System.IO.Path.GetFileNameWithoutExtension(zipPath)
            Dim scriptFolder As String = Nothing
            Dim scriptFile As String = Nothing
            values.TryGetValue("folder", scriptFolder)
            values.TryGetValue("script", scriptFile)

            package.IsScript = True
            package.Program = (If(package.Program, String.Empty)).Trim()
            package.Version = (If(package.Version, String.Empty)).Trim()
            package.Exe = String.Empty
            package.Script = (If(scriptFile, String.Empty)).Trim().Replace("/"c, "\"c)

            If package.Program.Length = 0 Then
                Throw New InvalidOperationException("zenvinor-package.ini of the EPLAN script in " &
                    System.IO.Path.GetFileName(zipPath) & " has no Program=.")
            End If

            Dim fallback As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
                zipBase, "^(?<name>.*?)[\s_-]+v?(?<version>\d+(\.\d+)+)$")
            If package.Version.Length = 0 Then
                package.Version = If(fallback.Success, fallback.Groups("version").Value, "0.0.0")
            End If

            scriptFolder = If(String.IsNullOrWhiteSpace(scriptFolder), package.Program, scriptFolder.Trim())
            ' Folder= defaults to Program=, and the name must meet several rules. It must be one
            ' valid folder name; GetInvalidFileNameChars includes both slashes, so no subpath is
            ' possible. It must not start with an underscore, which marks _Staging and _Previous.
            ' It must not start or end with a dot, which also refuses . and ... It must not be
            ' Dashboard.
            If scriptFolder.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse
                scriptFolder.StartsWith("_", StringComparison.Ordinal) OrElse
                scriptFolder.StartsWith(".", StringComparison.Ordinal) OrElse
                scriptFolder.EndsWith(".", StringComparison.Ordinal) OrElse
                String.Equals(scriptFolder, "Dashboard", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("The EPLAN script package in " & System.IO.Path.GetFileName(zipPath) & " names an invalid folder: '" & scriptFolder & "'.")
            End If
            ' The script file must be a .vb file.
            If package.Script.Length = 0 OrElse Not package.Script.EndsWith(".vb", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("zenvinor-package.ini of " & package.Program & " must name the script file (Script=<name>.vb).")
            End If

            ' Unlike a program folder, only the package files below the folder
            ' belong to the script; user files and result folders are kept.
            For Each entry As System.IO.Compression.ZipArchiveEntry In files
                Dim relativeZip As String = entry.FullName.Replace("\"c, "/"c)
                If Not relativeZip.StartsWith(package.ZipPrefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim relative As String = relativeZip.Substring(package.ZipPrefix.Length).Replace("/"c, "\"c)
                ' Setup files are excluded only at the package root; a file of the same name in a
                ' subfolder is a package file.
                If relative.IndexOf("\"c) >= 0 OrElse
                   Not ScriptSetupFiles.Contains(relative, StringComparer.OrdinalIgnoreCase) Then
                    Dim parts As String() = relative.Split("\"c)
                    ' These paths are later combined with the script folder and written into the
                    ' files list. So .. segments, empty segments from leading or doubled
                    ' separators, and rooted paths are refused here.
                    If parts.Any(Function(part) part = ".." OrElse part.Length = 0) OrElse
                       System.IO.Path.IsPathRooted(relative) Then
                        Throw New InvalidOperationException("The zip contains an unsafe path and is not installed: " & entry.FullName)
                    End If
                    package.Files.Add(relative)
                End If
            Next

            ' Script= had its slashes turned into backslashes, so a script in a subfolder matches
            ' its entry in Files.
            If Not package.Files.Contains(package.Script, StringComparer.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("The script " & package.Script & " named in zenvinor-package.ini is not in the package (" & package.ZipPrefix & ").")
            End If

            package.TargetFolder = System.IO.Path.Combine(scriptRoot, scriptFolder)
            ' Without a manifest the installed version stays empty.
            package.InstalledVersion = If(System.IO.File.Exists(System.IO.Path.Combine(package.TargetFolder, ManifestName)),
                ReadInstalledVersion(package.TargetFolder), String.Empty)
            ' ExistingFolder flags a folder that exists without a manifest; same-named files in it
            ' get overwritten by the install.
            package.ExistingFolder = package.InstalledVersion.Length = 0 AndAlso
                System.IO.Directory.Exists(package.TargetFolder)
            Return package
        End Function

        ''' <summary>
        '''     Installs an EPLAN script zip: the package files are replaced below
        '''     the script folder; user files and result folders stay. Returns a
        '''     description per script for the dashboard.
        ''' </summary>
        Public Shared Function InstallScripts(ByVal zipPath As String,
                                              ByVal scriptRoot As String) As List(Of String)

            ' Analyze needs an install folder. Program roots get targets there but are refused
            ' just below, so nothing is written to it.
            Dim packages As List(Of PackageInfo) = Analyze(zipPath, DefaultInstallFolder(), scriptRoot)
            If packages.Any(Function(package) Not package.IsScript) Then
                Throw New InvalidOperationException(System.IO.Path.GetFileName(zipPath) &
                    " contains programs as well as EPLAN scripts; install them from separate zips.")
            End If

            Dim messages As List(Of String) = New List(Of String)()
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipPath)
                For Each package As PackageInfo In packages
                    InstallScript(archive, package, scriptRoot, zipPath)
                    messages.Add(package.Program & " " & package.Version &
                        If(package.InstalledVersion.Length > 0, " (was " & package.InstalledVersion & ")", " (new)") &
                        " -> " & package.TargetFolder)
                Next
            End Using

            Return messages
        End Function

        ' Replaces the package files (plus the manifest and the files list) of
        ' one script below the script folder; everything else is kept. The
        ' replaced files are kept in _Previous and come back when the
        ' installation fails.
        Private Shared Sub InstallScript(ByVal archive As System.IO.Compression.ZipArchive,
                                         ByVal package As PackageInfo,
                                         ByVal scriptRoot As String,
                                         ByVal zipPath As String)
            Dim folderName As String = System.IO.Path.GetFileName(package.TargetFolder)
            Dim targetRoot As String = System.IO.Path.GetFullPath(package.TargetFolder).TrimEnd("\"c) & "\"
            Dim staging As String = System.IO.Path.Combine(scriptRoot, StagingFolderName, Guid.NewGuid().ToString("N"))
            ' before-install marks a backup taken when no manifest version was found.
            Dim previousFolder As String =
                System.IO.Path.Combine(scriptRoot, PreviousFolderName,
                    folderName & "_" & SafeFolderName(If(package.InstalledVersion.Length > 0,
                    package.InstalledVersion, "before-install")) & "_" & DateTime.Now.ToString("yyyyMMdd-HHmmss"))
            ' The manifest and files list are backed up like package files but never copied from
            ' staging; they are written after all package files.
            Dim setup As String() = {ManifestName, ScriptFilesListName}
            Dim carried As List(Of String) = New List(Of String)()

            ' Package files that did not exist before; a failed installation
            ' removes them again.
            Dim created As List(Of String) = New List(Of String)()

            Try
                Extract(archive, package.ZipPrefix, staging)

                Try
                    ' Each existing file is backed up to _Previous before it is
                    ' overwritten; the manifest and the files list are written
                    ' afterwards.
                    For Each relative As String In package.Files.Concat(setup)
                        Dim target As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(targetRoot, relative))
                        ' Package.Files were checked in ReadScriptPackage; this repeats the
                        ' containment test against the resolved target folder.
                        If Not target.StartsWith(targetRoot, StringComparison.OrdinalIgnoreCase) Then
                            Throw New InvalidOperationException("Unsafe path in the package: " & relative)
                        End If
                        If System.IO.File.Exists(target) Then
                            Dim keeping As String = System.IO.Path.Combine(previousFolder, relative)
                            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(keeping))
                            System.IO.File.Copy(target, keeping, True)
                            carried.Add(relative)
                        ElseIf Not setup.Contains(relative) Then
                            ' Only new package files count as created. A new manifest or files
                            ' list is covered in the rollback by setup minus carried.
                            created.Add(relative)
                        End If
                        If Not setup.Contains(relative) Then
                            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target))
                            System.IO.File.Copy(System.IO.Path.Combine(staging, relative), target, True)
                        End If
                    Next

                    ' The old list is read before it is overwritten and merged with the new files,
                    ' so uninstall also removes files that only an earlier version brought. Old
                    ' list a.vb, b.vb plus new a.vb, c.vb gives a.vb, b.vb, c.vb.
                    Dim listed As List(Of String) = New List(Of String)(ReadScriptFiles(package.TargetFolder))
                    listed.AddRange(package.Files.Where(Function(relative) Not listed.Contains(relative, StringComparer.OrdinalIgnoreCase)))

                    System.IO.File.WriteAllLines(System.IO.Path.Combine(package.TargetFolder, ScriptFilesListName), listed.ToArray(), New System.Text.UTF8Encoding(False))

                    Dim lines As List(Of String) = New List(Of String)()
                    lines.Add("; Installed by the RalmeLix for this user. Script folder: " & package.TargetFolder)
                    lines.Add("Type=" & ScriptType)
                    lines.Add("Program=" & package.Program)
                    lines.Add("Version=" & package.Version)
                    lines.Add("Script=" & package.Script)
                    lines.Add("Folder=" & folderName)
                    lines.Add("InstalledAt=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    lines.Add("Package=" & System.IO.Path.GetFileName(zipPath))
                    System.IO.File.WriteAllLines(System.IO.Path.Combine(package.TargetFolder, ManifestName), lines.ToArray(), New System.Text.UTF8Encoding(False))
                Catch ex As Exception
                    ' When the installation is aborted midway, the new files go
                    ' and the old files come back from _Previous.
                    For Each relative As String In created.Concat(setup.Where(Function(name) Not carried.Contains(name)))
                        ' This deletes new package files, plus any manifest or files list written
                        ' by this run that had no earlier copy.
                        DeleteFileQuietly(System.IO.Path.Combine(package.TargetFolder, relative))
                    Next
                    ' Every backed-up file, setup files included, is copied back. Copy failures
                    ' are ignored so the original error is reported.
                    For Each relative As String In carried
                        Try
                            System.IO.File.Copy(System.IO.Path.Combine(previousFolder, relative),
                                System.IO.Path.Combine(package.TargetFolder, relative), True)
                        Catch
                        End Try
                    Next
                    ' Nothing was backed up, so the backup folder serves no purpose.
                    If carried.Count = 0 Then DeleteQuietly(previousFolder)
                    ' IO and access errors get a message naming the folder; other exceptions pass
                    ' through unchanged.
                    If TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is System.UnauthorizedAccessException Then
                        Throw New InvalidOperationException(package.Program & " was not installed: a file is in use or cannot be written (" & ex.Message &
                            "). Close EPLAN or the program that uses the folder and try again." & Environment.NewLine & package.TargetFolder, ex)
                    End If
                    Throw
                End Try
            Finally
                DeleteQuietly(staging)
                DeleteQuietly(System.IO.Path.Combine(scriptRoot, StagingFolderName), onlyWhenEmpty:=True)
            End Try

            ' DeletePrevious runs only on success and only when a backup exists; it keeps this
            ' backup and drops older ones.
            If carried.Count > 0 Then DeletePrevious(scriptRoot, folderName, previousFolder)
        End Sub

        ''' <summary>
        '''     Removes an EPLAN script below its own folder: all files of the
        '''     installed files list plus the files list and the manifest are
        '''     deleted; files and folders that user work left behind remain.
        '''     Files in use block the deletion.
        ''' </summary>
        Public Shared Function UninstallScript(ByVal scriptFolder As String,
                                               ByVal scriptRoot As String) As List(Of String)
            If Not IsScriptFolder(scriptFolder) Then
                Throw New InvalidOperationException("Not an EPLAN script installed by the RalmeLix: " & scriptFolder)
            End If
            Dim targetRoot As String = System.IO.Path.GetFullPath(scriptFolder).TrimEnd("\"c) & "\"

            ' Setup files that exist, each checked to lie below the script
            ' folder.
            Dim setupFiles As List(Of String) = New List(Of String)()
            ' The files list and the manifest come after the listed package files, so they are
            ' deleted last.
            For Each relative As String In ReadScriptFiles(scriptFolder).Concat(New String() {ScriptFilesListName, ManifestName})
                Dim target As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(targetRoot, relative))
                ' Entries that resolve outside the folder, or no longer exist, are skipped without
                ' error.
                If target.StartsWith(targetRoot, StringComparison.OrdinalIgnoreCase) AndAlso
                   System.IO.File.Exists(target) Then setupFiles.Add(target)
            Next

            ' The setup files may be in use (script running in EPLAN); the
            ' deletion then names the files instead of half removing the script.
            Dim locked As List(Of String) = New List(Of String)()
            ' Every file is opened exclusively before any is deleted, so a single locked file
            ' leaves the script complete.
            For Each file As String In setupFiles
                Try
                    Using stream As System.IO.FileStream = New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                    End Using
                Catch ex As System.IO.IOException
                    locked.Add(file.Substring(targetRoot.Length))
                Catch ex As UnauthorizedAccessException
                    ' Unlike FindLockedFiles, a read-only file counts as blocking here, since
                    ' File.Delete fails on it.
                    locked.Add(file.Substring(targetRoot.Length))
                End Try
            Next
            If locked.Count > 0 Then
                Throw New InvalidOperationException("Nothing was removed: in use or read-only: " & String.Join(", ", locked) & Environment.NewLine &
                    "Close EPLAN and try again." & Environment.NewLine & scriptFolder)
            End If

            For Each file As String In setupFiles
                System.IO.File.Delete(file)
            Next

            ' Longest paths come first, so subfolders are tried before their parents. Only empty
            ' folders go, so folders holding user files stay.
            For Each folder As String In System.IO.Directory.GetDirectories(scriptFolder, "*", System.IO.SearchOption.AllDirectories).
                OrderByDescending(Function(path) path.Length)
                DeleteQuietly(folder, onlyWhenEmpty:=True)
            Next
            DeleteQuietly(scriptFolder, onlyWhenEmpty:=True)
            DeletePrevious(scriptRoot, System.IO.Path.GetFileName(scriptFolder))

            ' The note depends only on whether the folder still exists after the empty-folder
            ' cleanup.
            Return New List(Of String) From {"Removed: " & scriptFolder &
                If(System.IO.Directory.Exists(scriptFolder), " (your settings in this folder are kept)", String.Empty)}
        End Function

        ' Package files of the script (relative paths) from the installed files
        ' list, empty when no list was installed.
        Private Shared Function ReadScriptFiles(ByVal scriptFolder As String) As List(Of String)
            Dim filesPath As String = System.IO.Path.Combine(scriptFolder, ScriptFilesListName)
            If Not System.IO.File.Exists(filesPath) Then Return New List(Of String)()

            ' Lines are trimmed and blank lines dropped, so trailing spaces or an empty last line
            ' add no entry.
            Return System.IO.File.ReadAllLines(filesPath).
                Select(Function(line) line.Trim()).
                Where(Function(line) line.Length > 0).ToList()
        End Function

        ''' <summary>
        '''     Reads a signed ZenviNor status file: kind (Activation,
        '''     Revocations or another), license and product, revision, validity
        '''     and the hash of the package it belongs to. The installer does not
        '''     check the signature; that belongs to the loader.
        ''' </summary>
        Public Shared Function ReadStatus(ByVal signedPath As String) As StatusInfo

            ' The file is read as ASCII, which covers the magic and base64url lines it is expected
            ' to hold.
            Dim lines As String() = System.IO.File.ReadAllLines(signedPath, System.Text.Encoding.ASCII)
            If lines.Length < 2 OrElse Not String.Equals(lines(0).Trim(), SignedStatusMagic, StringComparison.Ordinal) Then
                Throw New InvalidOperationException(System.IO.Path.GetFileName(signedPath) & " is not a ZenviNor activation or status file.")
            End If

            ' Base64url uses - and _ where standard base64 uses + and /. They are mapped back here
            ' because Convert.FromBase64String accepts only the standard alphabet.
            Dim body64 As String = lines(1).Trim().Replace("-"c, "+"c).Replace("_"c, "/"c)
            body64 = body64.PadRight(body64.Length + ((4 - body64.Length Mod 4) Mod 4), "="c)
            ' The UTF-8 decoder is built to throw on invalid bytes, so a damaged payload fails
            ' here rather than reaching the XML parser as replacement characters. Any exception
            ' ends ReadStatus, and LatestActivation skips such files.
            Dim bodyElement As System.Xml.Linq.XElement = System.Xml.Linq.XDocument.Parse(
                New System.Text.UTF8Encoding(False, True).GetString(System.Convert.FromBase64String(body64))).Root
            Dim value As Func(Of String, String) =
                Function(name) If(bodyElement.Element(name) Is Nothing, String.Empty, bodyElement.Element(name).Value.Trim())

            Dim info As StatusInfo = New StatusInfo() With {
                .File = signedPath,
                .LicenseId = value("LicenseId"),
                .ProductId = value("ProductId"),
                .PackageHash = value("PackageHash")}
            ' Root names map to Activation or Revocations. Any other root name is kept as the
            ' kind, and every check here treats it as not an activation.
            info.Kind = If(bodyElement.Name.LocalName = "EplanActivation", "Activation",
                If(bodyElement.Name.LocalName = "EplanRevocations", "Revocations", bodyElement.Name.LocalName))

            Dim revision As Integer
            ' Revision stays -1 when missing or not an integer.
            If Integer.TryParse(value("Revision"), revision) Then info.Revision = revision

            Dim expires As DateTime
            If DateTime.TryParse(value("ExpiresAt"), System.Globalization.CultureInfo.InvariantCulture,
                    System.Globalization.DateTimeStyles.RoundtripKind, expires) Then
                ' RoundtripKind keeps a Z or an offset. A value without either is Unspecified,
                ' which ToUniversalTime treats as local time. When set, ExpiresAt is in UTC.
                info.ExpiresAt = expires.ToUniversalTime()
            End If

            Return info
        End Function

        ''' <summary>
        '''     Of a set of signed files, the highest revision activation for the
        '''     license id; blacklists and unreadable files are skipped.
        ''' </summary>
        Public Shared Function LatestActivation(ByVal signedFiles As IEnumerable(Of String),
                                                ByVal licenseId As String) As StatusInfo

            Dim newest As StatusInfo = Nothing
            For Each signed As String In signedFiles
                Try
                    Dim info As StatusInfo = ReadStatus(signed)
                    ' The comparison is strictly greater, so on equal revisions the file seen
                    ' first stays. Unreadable files are skipped.
                    If info.Kind = "Activation" AndAlso
                       String.Equals(info.LicenseId, licenseId, StringComparison.OrdinalIgnoreCase) AndAlso
                       (newest Is Nothing OrElse info.Revision > newest.Revision) Then newest = info
                Catch
                End Try
            Next
            Return newest
        End Function

        ''' <summary>
        '''     Default module folder of the EPLAN licensed modules, below the
        '''     per-user script root.
        ''' </summary>
        Public Shared Function DefaultModuleRoot() As String
            Return System.IO.Path.Combine(DefaultScriptRoot(), ModuleFolderName)
        End Function

        ''' <summary>
        '''     A folder is a module folder when its zenvinor-package.ini marks the
        '''     LicensedModule type.
        ''' </summary>
        Public Shared Function IsModuleFolder(ByVal folder As String) As Boolean
            Dim iniPath As String = System.IO.Path.Combine(folder, ManifestName)
            If Not System.IO.File.Exists(iniPath) Then Return False

            Dim packageType As String = Nothing
            ParseIni(System.IO.File.ReadAllText(iniPath)).TryGetValue("type", packageType)
            Return String.Equals((If(packageType, String.Empty)).Trim(), ModuleType, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        '''     Reads a signed ZenviNor EPLAN module (.kds) and returns the package
        '''     properties for the dashboard. The program name from the license
        '''     in the signed container names the module folder.
        ''' </summary>
        Public Shared Function ReadModule(ByVal kdsPath As String,
                                          ByVal moduleRoot As String) As ModuleInfo

            Dim file As System.IO.FileInfo = New System.IO.FileInfo(kdsPath)
            If Not file.Exists Then Throw New InvalidOperationException("File not found: " & kdsPath)
            ' 64 MB is 67,108,864 bytes; larger files are refused before being read into memory.
            If file.Length > 64 * 1024 * 1024 Then
                Throw New InvalidOperationException(file.Name & " is larger than 64 MB and is not a ZenviNor module.")
            End If

            ' On Windows Environment.NewLine is CRLF; it is turned into LF first, so files with
            ' either line end split the same.
            Dim allLines As String() = System.IO.File.ReadAllText(kdsPath, System.Text.Encoding.UTF8).Replace(Environment.NewLine, vbLf).Split(CChar(vbLf))
            If allLines.Length < 3 OrElse Not String.Equals(allLines(0).Trim(), SignedPackageMagic, StringComparison.Ordinal) Then
                Throw New InvalidOperationException(file.Name & " is not a signed ZenviNor EPLAN module (.kds). Older unsigned packages must be reissued by ZenviNor.")
            End If

            Dim body64 As String = allLines(1).Trim().Replace("-"c, "+"c).Replace("_"c, "/"c)
            body64 = body64.PadRight(body64.Length + ((4 - body64.Length Mod 4) Mod 4), "="c)
            Dim bodyDocument As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(
                New System.Text.UTF8Encoding(False, True).GetString(System.Convert.FromBase64String(body64)))
            ' The license lives in an Entitlements element below the payload root; without it the
            ' file is refused.
            Dim entitlements As System.Xml.Linq.XElement =
                If(bodyDocument.Root Is Nothing, Nothing, bodyDocument.Root.Element("Entitlements"))

            If entitlements Is Nothing Then
                Throw New InvalidOperationException(file.Name & " has no license information and is not a ZenviNor module.")
            End If

            Dim value As Func(Of String, String) =
                Function(name) If(entitlements.Element(name) Is Nothing, String.Empty, entitlements.Element(name).Value.Trim())

            Dim info As ModuleInfo = New ModuleInfo() With {
                .Program = value("ProgramName"),
                .Version = value("ProductVersion"),
                .ProductId = value("ProductId"),
                .LicenseId = value("LicenseId"),
                .MachineId = value("MachineId"),
                .SourceFile = file.FullName
            }
            Dim licenseeParts As String() = {value("Username"), value("Company")}
            ' Only non-empty parts are joined: user and company give user @ company, and a lone
            ' company stays as it is.
            info.Licensee = String.Join(" @ ", licenseeParts.Where(Function(part) part.Length > 0))
            Dim expiresText As String = value("ExpiresAt")
            ' A longer value keeps its first 10 characters, which is the yyyy-MM-dd part of an ISO
            ' timestamp.
            info.Expires = If(expiresText.Length = 0, "no expiry",
                If(expiresText.Length >= 10, expiresText.Substring(0, 10), expiresText))

            If info.Program.Length = 0 Then Throw New InvalidOperationException(file.Name & " names no program.")
            Dim folderName As String = SafeFolderName(info.Program)
            ' The folder comes from the licensed program name. A leading dot is refused because
            ' SafeFolderName does not strip it.
            If folderName.Length = 0 OrElse folderName.StartsWith("_", StringComparison.Ordinal) OrElse
               folderName.StartsWith(".", StringComparison.Ordinal) Then
                Throw New InvalidOperationException(file.Name & " names an invalid program: '" & info.Program & "'.")
            End If
            info.TargetFolder = System.IO.Path.Combine(moduleRoot, folderName)
            ' A folder that exists without a LicensedModule manifest counts as not installed.
            info.InstalledVersion = If(IsModuleFolder(info.TargetFolder),
                ReadInstalledVersion(info.TargetFolder), String.Empty)
            Return info
        End Function

        ''' <summary>
        '''     Installs an EPLAN module below the module root: the module file
        '''     and the given signed status files go into the module folder; the
        '''     previously installed module files are backed up below _Previous.
        '''     The license check belongs to the ZenviNor licensed loader, not to
        '''     the installer.
        ''' </summary>
        Public Shared Function InstallModule(ByVal kdsPath As String,
                                             ByVal moduleRoot As String,
                                             Optional ByVal statusFiles As List(Of String) = Nothing) As String

            Dim info As ModuleInfo = ReadModule(kdsPath, moduleRoot)
            Dim fileName As String = System.IO.Path.GetFileName(info.SourceFile)
            Dim previous As String = System.IO.Path.Combine(moduleRoot, PreviousFolderName,
                System.IO.Path.GetFileName(info.TargetFolder) & "_" & SafeFolderName(
                If(info.InstalledVersion.Length > 0, info.InstalledVersion, "before-install")) & "_" & DateTime.Now.ToString("yyyyMMdd-HHmmss"))

            System.IO.Directory.CreateDirectory(info.TargetFolder)
            ' The old module files are listed before the new one is copied, so the list never
            ' includes the new file.
            Dim oldModules As List(Of String) = System.IO.Directory.GetFiles(info.TargetFolder, "*.kds").ToList()

            ' Installing a module from its own module folder would copy the file onto itself, so
            ' it is refused.
            If String.Equals(System.IO.Path.GetDirectoryName(info.SourceFile),
                             System.IO.Path.GetFullPath(info.TargetFolder).TrimEnd("\"c),
                             StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException(fileName & " is already the installed file.")
            End If

            ' The installed module files are backed up to _Previous before they
            ' are replaced.
            If oldModules.Count > 0 Then
                System.IO.Directory.CreateDirectory(previous)
                For Each oldModule As String In oldModules
                    ' Backups are copies; the installed files stay in place until they are
                    ' overwritten or deleted below.
                    System.IO.File.Copy(oldModule, System.IO.Path.Combine(previous, System.IO.Path.GetFileName(oldModule)), True)
                Next
            End If

            Try
                System.IO.File.Copy(info.SourceFile, System.IO.Path.Combine(info.TargetFolder, fileName), True)
                If statusFiles IsNot Nothing Then
                    For Each statusFile As String In statusFiles
                        System.IO.File.Copy(statusFile, System.IO.Path.Combine(info.TargetFolder, System.IO.Path.GetFileName(statusFile)), True)
                    Next
                End If

                ' Old module files with another name are removed; their copies
                ' stay in _Previous.
                For Each oldModule As String In oldModules
                    ' A same-named old file was already overwritten by the copy above.
                    If Not String.Equals(System.IO.Path.GetFileName(oldModule), fileName, StringComparison.OrdinalIgnoreCase) Then System.IO.File.Delete(oldModule)
                Next

                Dim lines As List(Of String) = New List(Of String)()
                lines.Add("; Installed by the RalmeLix for this user. The ZenviNor Licensed Loader checks and loads this module into EPLAN.")
                lines.Add("Type=" & ModuleType)
                lines.Add("Program=" & info.Program)
                lines.Add("Version=" & info.Version)
                lines.Add("Module=" & fileName)
                lines.Add("ProductId=" & info.ProductId)
                lines.Add("LicenseId=" & info.LicenseId)
                lines.Add("Licensee=" & info.Licensee)
                lines.Add("Expires=" & info.Expires)
                lines.Add("InstalledAt=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                System.IO.File.WriteAllLines(System.IO.Path.Combine(info.TargetFolder, ManifestName),
                    lines.ToArray(), New System.Text.UTF8Encoding(False))
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' A file is in use or cannot be written: the old module files
                ' come back from _Previous.
                For Each oldModule As String In oldModules
                    ' Only IO and access errors roll back: the copies in _Previous are put back
                    ' over the module files. Restore failures are ignored so the original error is
                    ' reported.
                    Try
                        System.IO.File.Copy(System.IO.Path.Combine(previous, System.IO.Path.GetFileName(oldModule)), oldModule, True)
                    Catch
                    End Try
                Next
                ' A new module file under another name goes again, so the folder keeps one module.
                If Not oldModules.Any(Function(oldModule) String.Equals(System.IO.Path.GetFileName(oldModule), fileName, StringComparison.OrdinalIgnoreCase)) Then
                    Try
                        System.IO.File.Delete(System.IO.Path.Combine(info.TargetFolder, fileName))
                    Catch
                    End Try
                End If
                Throw New InvalidOperationException(info.Program & " was not installed: a file is in use or cannot be written (" & ex.Message & ")." &
                    Environment.NewLine & info.TargetFolder, ex)
            End Try

            ' The backup just made is kept; older backups of this module folder are deleted.
            If oldModules.Count > 0 Then DeletePrevious(moduleRoot, System.IO.Path.GetFileName(info.TargetFolder), previous)
            Return info.Program & " " & info.Version &
                If(info.InstalledVersion.Length > 0, " (was " & info.InstalledVersion & ")", " (new)") &
                " -> " & info.TargetFolder
        End Function

        ''' <summary>
        '''     True when the zip holds an EPLAN module per its manifest; every
        '''     other zip, also a damaged or an unreadable one, belongs to the
        '''     normal installer.
        ''' </summary>
        Public Shared Function IsModuleZip(ByVal zipPath As String) As Boolean
            Try
                Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipPath)
                    ' Only a manifest at the zip root marks a module zip, and any read failure
                    ' means a normal package.
                    Dim entry As System.IO.Compression.ZipArchiveEntry = archive.Entries.FirstOrDefault(
                        Function(candidate) String.Equals(candidate.FullName, ManifestName, StringComparison.OrdinalIgnoreCase))
                    If entry Is Nothing Then Return False

                    Dim packageType As String = Nothing
                    Using reader As System.IO.StreamReader = New System.IO.StreamReader(entry.Open())
                        ParseIni(reader.ReadToEnd()).TryGetValue("type", packageType)
                    End Using
                    Return String.Equals((If(packageType, String.Empty)).Trim(), ModuleType, StringComparison.OrdinalIgnoreCase)
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Reads an EPLAN module zip: kds and signed files land in a staging
        '''     folder below the module root that the caller removes again (with
        '''     DeleteStaging) once the module is installed. The zip holds only
        '''     one module and only activations for this module.
        ''' </summary>
        Public Shared Function ReadModuleZip(ByVal zipPath As String,
                                             ByVal moduleRoot As String,
                                             ByRef staging As String) As ModuleInfo

            ' staging is set before anything can fail, so the caller's DeleteStaging in Finally
            ' also cleans up after an exception here.
            staging = System.IO.Path.Combine(moduleRoot, StagingFolderName, Guid.NewGuid().ToString("N"))
            Dim zipFile As String = System.IO.Path.GetFileName(zipPath)
            Dim kdsPath As String = Nothing
            Dim statusFiles As List(Of String) = New List(Of String)()

            System.IO.Directory.CreateDirectory(staging)

            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipPath)
                For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                    ' Empty folder entries are skipped.
                    If entry.FullName.EndsWith("/", StringComparison.Ordinal) AndAlso entry.Length = 0 Then Continue For
                    ' Any other entry with a slash or backslash is refused, so every extracted
                    ' name lands directly in staging.
                    If entry.FullName.IndexOfAny(New Char() {"/"c, "\"c}) >= 0 OrElse entry.Name <> entry.FullName Then
                        Throw New InvalidOperationException(zipFile & " is not a ZenviNor module zip: it contains folders (" & entry.FullName & ").")
                    End If

                    Dim extension As String = System.IO.Path.GetExtension(entry.Name).ToLowerInvariant()
                    If extension = ".kds" Then
                        If kdsPath IsNot Nothing Then
                            Throw New InvalidOperationException(zipFile & " contains more than one module (.kds); ZenviNor sends one module per zip.")
                        End If
                        kdsPath = System.IO.Path.Combine(staging, entry.Name)
                        System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, kdsPath, True)
                    ElseIf extension = ".signed" Then
                        Dim statusPath As String = System.IO.Path.Combine(staging, entry.Name)
                        System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, statusPath, True)
                        statusFiles.Add(statusPath)
                    ElseIf String.Equals(entry.Name, ManifestName, StringComparison.OrdinalIgnoreCase) OrElse
                           ScriptSetupFiles.Contains(entry.Name, StringComparer.OrdinalIgnoreCase) Then
                        ' The manifest and the kit files are allowed in a module
                        ' zip and are not installed.
                    Else
                        Throw New InvalidOperationException(zipFile & " is not a ZenviNor module zip: unexpected file " & entry.Name & ".")
                    End If
                Next
            End Using

            If kdsPath Is Nothing Then Throw New InvalidOperationException(zipFile & " contains no module (.kds).")

            Dim info As ModuleInfo = ReadModule(kdsPath, moduleRoot)
            For Each statusFile As String In statusFiles
                Dim status As StatusInfo = ReadStatus(statusFile)
                ' A blacklist or a foreign activation refuses the whole zip before anything is
                ' installed.
                If status.Kind <> "Activation" Then
                    Throw New InvalidOperationException(zipFile & " contains a blacklist file (" & System.IO.Path.GetFileName(statusFile) & "); a module zip holds activations only.")
                End If
                If Not String.Equals(status.LicenseId, info.LicenseId, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException(zipFile & ": the activation " & System.IO.Path.GetFileName(statusFile) & " belongs to another license than the module.")
                End If
                info.StatusFiles.Add(statusFile)
            Next

            ' The newest activation, and whether its package hash matches the
            ' module file.
            info.Activation = LatestActivation(info.StatusFiles, info.LicenseId)
            If info.Activation IsNot Nothing Then
                Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                    ' BitConverter gives upper-case hex pairs joined by hyphens. Without the
                    ' hyphens the SHA-256 is 64 hex characters, compared case-insensitively with
                    ' PackageHash. A mismatch only sets the flag; it does not stop the install.
                    info.ActivationMatchesModule = String.Equals(info.Activation.PackageHash,
                        System.BitConverter.ToString(sha.ComputeHash(System.IO.File.ReadAllBytes(kdsPath))).Replace("-", String.Empty),
                        StringComparison.OrdinalIgnoreCase)
                End Using
            End If
            Return info
        End Function

        ''' <summary>
        '''     Removes the staging folder of one zip and the staging root below
        '''     the module root when it is empty.
        ''' </summary>
        Public Shared Sub DeleteStaging(ByVal staging As String,
                                        ByVal moduleRoot As String)
            ' staging may be Nothing, for example when ReadModuleZip threw before setting it.
            If Not String.IsNullOrEmpty(staging) Then DeleteQuietly(staging)
            DeleteQuietly(System.IO.Path.Combine(moduleRoot, StagingFolderName), onlyWhenEmpty:=True)
        End Sub

        ''' <summary>
        '''     Installs a module zip and describes it for the dashboard; the
        '''     staging folder is removed again afterwards.
        ''' </summary>
        Public Shared Function InstallModuleZip(ByVal zipPath As String,
                                                ByVal moduleRoot As String) As String

            Dim staging As String = Nothing
            Try
                Dim info As ModuleInfo = ReadModuleZip(zipPath, moduleRoot, staging)
                Return InstallModule(info.SourceFile, moduleRoot, info.StatusFiles) &
                    If(info.StatusFiles.Count > 0,
                       ", with " & info.StatusFiles.Count.ToString() & " activation file(s)", String.Empty)
            Finally
                DeleteStaging(staging, moduleRoot)
            End Try
        End Function

        ''' <summary>
        '''     The module folder of the license id, or Nothing when the license
        '''     is not installed yet. Staging and _Previous folders do not count.
        ''' </summary>
        Public Shared Function FindModuleFolder(ByVal moduleRoot As String,
                                                ByVal licenseId As String) As String

            If Not System.IO.Directory.Exists(moduleRoot) Then Return Nothing

            For Each folder As String In System.IO.Directory.GetDirectories(moduleRoot)
                ' _Staging and _Previous sit in the module root and are skipped.
                If System.IO.Path.GetFileName(folder).StartsWith("_", StringComparison.Ordinal) Then Continue For
                If IsModuleFolder(folder) Then
                    Dim values As Dictionary(Of String, String) = ParseIni(System.IO.File.ReadAllText(System.IO.Path.Combine(folder, ManifestName)))
                    Dim value As String = Nothing
                    ' Keys are case-insensitive, so licenseid finds LicenseId= as written by
                    ' InstallModule. The first matching folder wins.
                    values.TryGetValue("licenseid", value)
                    If String.Equals((If(value, String.Empty)).Trim(), licenseId, StringComparison.OrdinalIgnoreCase) Then Return folder
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        '''     Installs a signed activation file into the module folder of its
        '''     license id. Blacklists are not imported that way.
        ''' </summary>
        Public Shared Function InstallStatusFile(ByVal signedPath As String,
                                                 ByVal moduleRoot As String) As String

            Dim info As StatusInfo = ReadStatus(signedPath)
            If info.Kind <> "Activation" Then
                Throw New InvalidOperationException("This is a ZenviNor blacklist file, not an activation. Import it in EPLAN: ZenviNor Tools > Licenses > Manage > More > Import signed status...")
            End If
            Dim folder As String = FindModuleFolder(moduleRoot, info.LicenseId)
            If folder Is Nothing Then
                Throw New InvalidOperationException("No installed module belongs to this activation (License ID " & info.LicenseId & "). Install the module zip from ZenviNor first; it contains the activation.")
            End If

            ' A file of the same name is overwritten; other activation files in the folder stay.
            System.IO.File.Copy(signedPath, System.IO.Path.Combine(folder, System.IO.Path.GetFileName(signedPath)), True)
            ' ExpiresText is ? when the activation has no readable expiry.
            Return "Activation revision " & info.Revision.ToString() & " (valid until " & info.ExpiresText & ") -> " & folder
        End Function

        ''' <summary>
        '''     Removes an installed module: the module files, the status files
        '''     and the manifest are deleted, then the empty module folder and its
        '''     backups in _Previous.
        ''' </summary>
        Public Shared Function UninstallModule(ByVal moduleFolder As String,
                                               ByVal moduleRoot As String) As List(Of String)

            If Not IsModuleFolder(moduleFolder) Then
                Throw New InvalidOperationException("Not a licensed EPLAN module installed by the RalmeLix: " & moduleFolder)
            End If

            ' Only module files, status files and the manifest are deleted; the folder goes only
            ' if nothing else is left.
            For Each file As String In System.IO.Directory.GetFiles(moduleFolder, "*.kds").Concat(
                                   System.IO.Directory.GetFiles(moduleFolder, "*.signed")).Concat(New String() {System.IO.Path.Combine(moduleFolder, ManifestName)})
                If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
            Next

            DeleteQuietly(moduleFolder, onlyWhenEmpty:=True)
            DeletePrevious(moduleRoot, System.IO.Path.GetFileName(moduleFolder))
            Return New List(Of String) From {"Removed: " & moduleFolder}
        End Function

        ''' <summary>
        '''     Console entry point of the elevated helper processes (/install,
        '''     /uninstall); the helpers only move/copy files and write the result
        '''     into the handover file. Returns the exit code.
        ''' </summary>
        Public Shared Function RunCommand(ByVal command As String,
                                          ByVal path As String,
                                          ByVal installFolder As String,
                                          ByVal resultFile As String) As Integer

            Dim resultLines As List(Of String) = New List(Of String)()
            Dim exitCode As Integer = 0
            Try
                If String.Equals(command, "/install", StringComparison.OrdinalIgnoreCase) Then
                    resultLines.AddRange(Install(path, installFolder))
                ElseIf String.Equals(command, "/uninstall", StringComparison.OrdinalIgnoreCase) AndAlso IsScriptFolder(path) Then
                    ' The script check sits before the plain /uninstall branch, so the elevated
                    ' helper never removes a per-user script.
                    Throw New InvalidOperationException("EPLAN scripts are removed per user from the dashboard window, not by the elevated helper: " & path)
                ElseIf String.Equals(command, "/uninstall", StringComparison.OrdinalIgnoreCase) Then
                    resultLines.AddRange(Uninstall(path, installFolder))
                Else
                    Throw New ArgumentException("Unknown command: " & command)
                End If
                ' The first line tells Run whether the lines after it are results or an error.
                resultLines.Insert(0, "OK")
            Catch ex As Exception
                ' On error any partial result lines are dropped, and the message follows ERROR.
                resultLines.Clear()
                resultLines.Add("ERROR")
                resultLines.Add(ex.Message)
                exitCode = 1
            End Try

            Try
                System.IO.File.WriteAllLines(resultFile, resultLines.ToArray(), New System.Text.UTF8Encoding(False))
            Catch
                ' Exit code 2 means the result file could not be written, and Run then reports
                ' that no result was given.
                exitCode = 2
            End Try

            Return exitCode
        End Function

        ''' <summary>
        '''     Installs or uninstalls directly in the install folder when the
        '''     account may write; otherwise the elevated helper runs over UAC
        '''     and hands back the result in a result file.
        ''' </summary>
        Public Shared Function Run(ByVal command As String,
                                   ByVal path As String,
                                   ByVal installFolder As String) As List(Of String)

            ' CanWrite creates the install folder as a side effect.
            If CanWrite(installFolder) Then
                ' Any command other than /install runs Uninstall here.
                Return If(String.Equals(command, "/install", StringComparison.OrdinalIgnoreCase),
                    Install(path, installFolder), Uninstall(path, installFolder))
            End If

            Dim resultFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                "RalmeLix_result_" & Guid.NewGuid().ToString("N") & ".txt")
            ' The install folder loses its trailing backslash because a backslash right before a
            ' closing quote escapes the quote in Windows command-line parsing, which would merge
            ' the following arguments. The argument order command, path, install folder, result
            ' file matches the parameters of RunCommand.
            Dim startInfo As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo(
                System.Windows.Forms.Application.ExecutablePath,
                command & " """ & path & """ """ & installFolder.TrimEnd("\"c) & """ """ & resultFile & """")
            ' The runas verb only works through the shell, so UseShellExecute must stay True; it
            ' raises the UAC prompt for the helper.
            startInfo.UseShellExecute = True
            startInfo.Verb = "runas"

            Try
                Using helper As System.Diagnostics.Process = System.Diagnostics.Process.Start(startInfo)
                    ' The helper's exit code is not read; success or failure comes only from the
                    ' result file.
                    helper.WaitForExit()
                End Using
            Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 1223
                ' This error code is taken as the declined UAC prompt and reported as a
                ' cancellation, because the helper never started and nothing changed.
                Throw New OperationCanceledException("Administrator rights were not given, so nothing was changed. Writing to " & installFolder & " needs them (or choose another install folder in Settings).")
            End Try

            ' A missing result file covers a helper that ended before writing, including
            ' RunCommand's exit code 2.
            If Not System.IO.File.Exists(resultFile) Then
                Throw New InvalidOperationException("The installer gave no result (" & resultFile & ").")
            End If

            Dim resultLines As List(Of String) = System.IO.File.ReadAllLines(resultFile).ToList()
            DeleteFileQuietly(resultFile)

            ' The first line is OK or ERROR, and on ERROR the remaining lines are the message. An
            ' empty file also counts as failure.
            If resultLines.Count = 0 OrElse resultLines(0) <> "OK" Then
                Throw New InvalidOperationException(String.Join(Environment.NewLine, resultLines.Skip(1)))
            End If

            Return resultLines.Skip(1).ToList()
        End Function

        ''' <summary>
        '''     Version recorded in the manifest of a program folder; "unknown" for
        '''     folders without manifest file or version, empty string when the
        '''     folder does not exist yet.
        ''' </summary>
        Public Shared Function ReadInstalledVersion(ByVal programFolder As String) As String
            Dim manifestPath As String = System.IO.Path.Combine(programFolder, ManifestName)
            If Not System.IO.File.Exists(manifestPath) Then
                Return If(System.IO.Directory.Exists(programFolder), "unknown", String.Empty)
            End If

            Dim version As String = Nothing
            ParseIni(System.IO.File.ReadAllText(manifestPath)).TryGetValue("version", version)
            ' A manifest without Version= also reads as unknown.
            Return If(version, "unknown")
        End Function

        ''' <summary>
        '''     Simple ini reader without the Windows API: key=value pairs, keys
        '''     case-insensitive, lines starting with ";" are comments.
        ''' </summary>
        Public Shared Function ParseIni(ByVal text As String) As Dictionary(Of String, String)
            Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Splitting on CR and LF with empty entries removed handles CRLF, LF and blank lines
            ' alike.
            For Each line As String In text.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim separator As Integer = line.IndexOf("="c)
                ' Lines without = or starting with = are skipped, which also drops [section]
                ' headers. Only the first = splits, so a value may contain =, and a repeated key
                ' keeps its last value.
                If separator <= 0 OrElse line.TrimStart().StartsWith(";", StringComparison.Ordinal) Then Continue For
                values(line.Substring(0, separator).Trim()) = line.Substring(separator + 1).Trim()
            Next
            Return values
        End Function

        ' Normalized version for the dashboard view. 1.3 gives 1.3.0,
        ' 1.4.0.0 gives 1.4.0. Version parsing only when all parts are numeric,
        ' so that suffixes like 1.7-7 remain as text.
        Private Shared Function ShortVersion(ByVal text As String) As String
            Dim version As System.Version = Nothing
            ' Version.TryParse needs two to four numeric parts.
            If String.IsNullOrWhiteSpace(text) OrElse Not System.Version.TryParse(text.Trim(), version) Then Return (If(text, String.Empty)).Trim()
            ' Build is -1 for a two-part version, hence Math.Max; Revision is dropped.
            Return $"{version.Major}.{version.Minor}.{Math.Max(0, version.Build)}"
        End Function

        ' Longest folder prefix common to all names in the package, in zip form
        ' with trailing slash (for instance "Tool/" or "Tool/sub/"); empty when
        ' there is none.
        Private Shared Function CommonRoot(ByVal names As List(Of String)) As String
            Dim prefix As String = String.Empty
            While True
                ' A rest without a slash, or one starting with a slash, yields an empty segment,
                ' so a file at the current level ends the descent.
                Dim segments As List(Of String) = names.Select(Function(name) name.Substring(prefix.Length)).
                    Select(Function(rest) If(rest.IndexOf("/"c) > 0, rest.Substring(0, rest.IndexOf("/"c) + 1), String.Empty)).
                    Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                ' The loop stops when names differ in their next folder or some name has no
                ' further folder. Example: Tool/a.exe and Tool/sub/b.dll give Tool/ on the first
                ' pass. The second pass sees an empty segment and sub/, so the result is Tool/.
                If segments.Count <> 1 OrElse segments(0).Length = 0 Then Exit While
                prefix &= segments(0)
            End While
            Return prefix
        End Function

        ' Folder part of a zip entry name, with trailing slash; empty for
        ' entries in the zip root.
        Private Shared Function FolderOf(ByVal fullName As String) As String
            Dim normalized As String = fullName.Replace("\"c, "/"c)
            Dim separator As Integer = normalized.LastIndexOf("/"c)
            Return If(separator >= 0, normalized.Substring(0, separator + 1), String.Empty)
        End Function

        Private Shared Function IsExe(ByVal entry As System.IO.Compression.ZipArchiveEntry) As Boolean
            Return entry.Name.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Normalize(ByVal text As String) As String
            ' Example: E-Projekt 5 gives eprojekt5.
            Return New String((If(text, String.Empty)).Where(Function(character) Char.IsLetterOrDigit(character)).ToArray()).ToLowerInvariant()
        End Function

        ''' <summary>
        '''     Folder name made from a program name: invalid characters become
        '''     underscores; an empty result falls back on the neutral name
        '''     "Program".
        ''' </summary>
        Public Shared Function SafeFolderName(ByVal name As String) As String
            Dim invalid As Char() = System.IO.Path.GetInvalidFileNameChars()
            ' Trailing dots are trimmed because Windows drops them from folder names; A/B. becomes
            ' A_B.
            Dim safe As String = New String((If(name, String.Empty)).Select(Function(character) If(invalid.Contains(character), "_"c, character)).ToArray()).Trim().TrimEnd("."c)
            ' An underscore prefix marks a folder as not a program folder; such
            ' a program folder would otherwise not be recognized again.
            If safe.StartsWith("_", StringComparison.Ordinal) Then safe = safe.TrimStart("_"c)
            ' A name that ends up empty, such as __ or only spaces, falls back to Program.
            Return If(safe.Length > 0, safe, "Program")
        End Function

        Private Shared Sub DeleteQuietly(ByVal folder As String, Optional ByVal onlyWhenEmpty As Boolean = False)
            Try
                If Not System.IO.Directory.Exists(folder) Then Return
                ' With onlyWhenEmpty the delete is attempted only on an empty folder.
                If onlyWhenEmpty AndAlso System.IO.Directory.EnumerateFileSystemEntries(folder).Any() Then Return
                ' The delete is recursive only without onlyWhenEmpty; errors are swallowed either
                ' way.
                System.IO.Directory.Delete(folder, Not onlyWhenEmpty)
            Catch
            End Try
        End Sub

        Private Shared Sub DeleteFileQuietly(ByVal file As String)
            Try
                If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
            Catch
            End Try
        End Sub

        ''' <summary>
        '''     Package properties of one installable program folder: program,
        '''     version, exe, and the folder it gets installed to.
        ''' </summary>
        Public Class PackageInfo
            Public Property Program As String = String.Empty
            Public Property Version As String = String.Empty
            Public Property Exe As String = String.Empty

            ' Path of the program folder inside the zip, with trailing slash;
            ' empty for packages whose files sit in the zip root.
            Public Property ZipPrefix As String = String.Empty

            Public Property TargetFolder As String = String.Empty
            Public Property InstalledVersion As String = String.Empty

            ' EPLAN script package: no program exe; Script names the script
            ' file, Files the package files below the script folder.
            ' ExistingFolder marks a target folder that exists without a
            ' manifest.
            Public Property IsScript As Boolean
            Public Property Script As String = String.Empty
            Public Property Files As List(Of String) = New List(Of String)()
            Public Property ExistingFolder As Boolean
        End Class

        ''' <summary>
        '''     Properties of one EPLAN licensed module below the module root:
        '''     module file and signed status files land in the module folder
        '''     named after the program name.
        ''' </summary>
        Public Class ModuleInfo
            Public Property Program As String = String.Empty
            Public Property Version As String = String.Empty
            Public Property ProductId As String = String.Empty
            Public Property LicenseId As String = String.Empty
            Public Property Licensee As String = String.Empty
            Public Property Expires As String = String.Empty
            Public Property SourceFile As String = String.Empty
            Public Property TargetFolder As String = String.Empty
            Public Property InstalledVersion As String = String.Empty

            ' Machine id from the license.
            Public Property MachineId As String = String.Empty

            ' Signed activation files of the zip; they land in the module folder
            ' in addition to the module file.
            Public Property StatusFiles As List(Of String) = New List(Of String)()

            ' Newest activation of the zip for the module's license id.
            Public Property Activation As StatusInfo

            ' True when the activation's package hash matches this module file.
            Public Property ActivationMatchesModule As Boolean
        End Class

        ''' <summary>
        '''     A signed ZenviNor status file next to a module: activation
        '''     or blacklist (Revocations), keyed by license id (product id for
        '''     blacklists), revision plus validity. The installer keeps the file
        '''     unchanged next to the module; the signature check belongs to the
        '''     loader.
        ''' </summary>
        Public Class StatusInfo
            Public Property Kind As String = String.Empty
            Public Property LicenseId As String = String.Empty
            Public Property ProductId As String = String.Empty
            ''' <summary>
            ''' -1 means no revision was read.
            ''' </summary>
            Public Property Revision As Integer = -1
            Public Property PackageHash As String = String.Empty
            Public Property ExpiresAt As Nullable(Of DateTime)

            ' Source path of the status file.
            Public Property File As String = String.Empty

            Public ReadOnly Property IsExpired As Boolean
                Get
                    ' ExpiresAt is UTC, so it is compared with UtcNow; a status without expiry
                    ' never expires.
                    Return ExpiresAt.HasValue AndAlso ExpiresAt.Value <= DateTime.UtcNow
                End Get
            End Property

            Public ReadOnly Property ExpiresText As String
                Get
                    ' The UTC expiry is shown as a local date.
                    Return If(ExpiresAt.HasValue, ExpiresAt.Value.ToLocalTime().ToString("yyyy-MM-dd"), "?")
                End Get
            End Property
        End Class
    End Class
End Namespace
