Imports System.IO

Namespace RalmeLix
    '''<summary>
    ''' The two fixed app shortcuts: the Start menu group "ZenviNor > RalmeLix"
    ''' (Windows search) and a desktop icon. Both are plain ".lnk" files.
    '''
    ''' On the first start of the installed copy, <see cref="EnsureOnStart"/> creates
    ''' any that are missing and stores that in the settings. On every start, a
    ''' shortcut whose exe is gone is pointed at the running exe again.
    ''' The link file target is read by <see cref="ShortcutFiles"/>.
    ''' </summary>
    Public NotInheritable Class AppShortcuts

        ''' <summary>The name of both shortcut files: RalmeLix.lnk.</summary>
        Public Const LinkName As String = "RalmeLix"

        ''' <summary>Groups the tile under "ZenviNor" in Windows search.</summary>
        Public Const StartMenuGroup As String = "ZenviNor"

        ''' <summary>Test-only: when set, the shortcuts go into this folder instead of the real Windows locations.</summary>
        Public Const TestRootVariable As String = "RALMELIX_SHORTCUT_ROOT"

        ''' <summary>
        ''' The constructor is private, so the class is never instantiated and only its shared
        ''' members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        '''<summary>The Start menu tile, "<Start Menu\Programs>\ZenviNor\RalmeLix.lnk" of the current user.</summary>
        Public Shared Function GetStartMenuLink() As String
            Dim testRoot As String = Environment.GetEnvironmentVariable(TestRootVariable)
            ' An unset or empty variable uses the real folder; with the root C:\t the tile becomes
            ' C:\t\Start Menu\ZenviNor\RalmeLix.lnk.
            Return Path.Combine(If(String.IsNullOrEmpty(testRoot), Environment.GetFolderPath(Environment.SpecialFolder.Programs), Path.Combine(testRoot, "Start Menu")), StartMenuGroup, "RalmeLix.lnk")
        End Function

        '''<summary>The desktop icon, "<Desktop>\RalmeLix.lnk".</summary>
        Public Shared Function GetDesktopLink() As String
            Dim testRoot As String = Environment.GetEnvironmentVariable(TestRootVariable)
            Return Path.Combine(If(String.IsNullOrEmpty(testRoot), Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), Path.Combine(testRoot, "Desktop")), "RalmeLix.lnk")
        End Function

        '''<summary>Where the shortcuts point: the installed exe if it exists, else exactly the running exe.</summary>
        Public Shared Function GetTargetExe(installFolder As String, runningExe As String) As String
            Dim installedExe As String = Path.Combine(installFolder, PackageInstaller.SafeFolderName(LinkName), Path.GetFileName(runningExe))
            ' If the installed exe is absent, the running exe is returned unchanged, so shortcuts
            ' still point at a file that exists.
            Return If(File.Exists(installedExe), installedExe, runningExe)
        End Function

        '''<summary>True if the running exe lies inside the install folder.</summary>
        Public Shared Function IsInstalledCopy(installFolder As String, runningExe As String) As Boolean
            Try
                ' The trailing backslash stops a sibling folder from matching: C:\Apps\RalmeLix
                ' must not match C:\Apps\RalmeLix2\x.exe.
                Dim folder As String = Path.GetFullPath(installFolder).TrimEnd("\"c) & "\"
                Return Path.GetFullPath(runningExe).StartsWith(folder, StringComparison.OrdinalIgnoreCase)
            Catch
                ' An empty or invalid path counts as not installed, so EnsureOnStart then changes
                ' nothing.
                Return False
            End Try
        End Function

        '''<summary>Creates the .lnk file (and its folder). With target = the exe itself, so the icon is the exe icon.</summary>
        Public Shared Sub CreateLink(linkPath As String, target As String)
            Directory.CreateDirectory(Path.GetDirectoryName(linkPath))
            ' Calls on this Object are late-bound and need Option Strict Off in this file.
            Dim shell = CreateObject("WScript.Shell")
            Try
                Dim link = shell.CreateShortcut(linkPath)
                link.TargetPath = target
                link.WorkingDirectory = Path.GetDirectoryName(target)
                ' Index 0 selects the first icon resource in the exe.
                link.IconLocation = target & ",0"
                link.Description = "Starts the latest ZenviNor programs, the installed EPLAN versions and your own shortcuts."
                link.Save()
                If Runtime.InteropServices.Marshal.IsComObject(link) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(link)
            Finally
                ' The shell is released even when creating or saving the link throws.
                If Runtime.InteropServices.Marshal.IsComObject(shell) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(shell)
            End Try
        End Sub

        '''<summary>Removes the .lnk and, if that empties the "ZenviNor" Start menu group folder, the folder too.</summary>
        Public Shared Sub RemoveLink(linkPath As String)
            If File.Exists(linkPath) Then File.Delete(linkPath)
            Dim groupFolder As String = Path.GetDirectoryName(linkPath)
            ' Only a folder named ZenviNor is removed, so deleting the desktop link never touches
            ' the Desktop folder. Other tiles in the group keep the folder alive.
            If String.Equals(Path.GetFileName(groupFolder), StartMenuGroup, StringComparison.OrdinalIgnoreCase) AndAlso
               Directory.Exists(groupFolder) AndAlso Not Directory.EnumerateFileSystemEntries(groupFolder).Any() Then
                Directory.Delete(groupFolder)
            End If
        End Sub

        '''<summary>What happens when the checkbox in the settings is changed: shortcut created ON, removed OFF.</summary>
        Public Shared Sub SetLink(linkPath As String, enabled As Boolean, target As String)
            If enabled Then CreateLink(linkPath, target) Else RemoveLink(linkPath)
        End Sub

        '''<summary>
        ''' What happens every time the Dashboard is started: the one-time creation of
        ''' the two shortcuts, the repair of shortcuts whose exe is gone, and the check
        ''' that "Start with Windows" points to the running installed copy. A copy that
        ''' is not the installed one does nothing here. Returns what changed.
        ''' </summary>
        Public Shared Function EnsureOnStart(settings As DashboardSettings, runningExe As String) As String
            ' A copy run from elsewhere never writes shortcuts, settings or the startup entry.
            If Not IsInstalledCopy(settings.GetInstallFolder(), runningExe) Then Return String.Empty

            Dim report As New List(Of String)

            '--- the one-time creation: missing shortcuts are created once; remembering it means
            '- a shortcut the user deliberately removes is not brought back later.
            If Not settings.AppShortcutsCreated Then
                If Not File.Exists(GetStartMenuLink()) Then
                    CreateLink(GetStartMenuLink(), runningExe)
                    report.Add("Start menu (Start > ZenviNor > RalmeLix)")
                End If
                If Not File.Exists(GetDesktopLink()) Then
                    CreateLink(GetDesktopLink(), runningExe)
                    report.Add("desktop")
                End If
                ' This is set even when both links already existed, so the creation check runs
                ' only once per user.
                settings.AppShortcutsCreated = True
                settings.Save()
            End If

            '--- every start: an existing shortcut that points at a file that is not there is repaired.
            Dim links = {GetStartMenuLink(), GetDesktopLink()}
            Dim labels = {"Start menu", "desktop"}
            For i As Integer = 0 To links.Length - 1
                ' A missing link is not recreated here, so a shortcut the user removed stays
                ' removed.
                If Not File.Exists(links(i)) Then Continue For
                Dim linkTarget As String = ShortcutFiles.GetLinkTarget(links(i))
                ' An empty target is left alone rather than treated as a missing exe.
                If linkTarget.Length > 0 AndAlso Not File.Exists(linkTarget) Then
                    CreateLink(links(i), runningExe)
                    report.Add(labels(i) & " shortcut repaired (its exe was gone)")
                End If
            Next

            '--- every start: keeps an existing "Start with Windows" entry pointing at the running installed copy. A disabled entry is not enabled.
            Dim startupTarget As String = DashboardSettings.GetStartWithWindowsTarget()
            ' An empty target means there is no entry. The comparison ignores case, matching
            ' Windows paths.
            If startupTarget.Length > 0 AndAlso Not String.Equals(startupTarget, runningExe, StringComparison.OrdinalIgnoreCase) Then
                DashboardSettings.SetStartWithWindows(True, runningExe)
                report.Add("Start with Windows now starts the installed copy (was " & startupTarget & ")")
            End If

            ' Returns an empty string when nothing changed. Otherwise, for example: "Starting the
            ' Dashboard: desktop; Start menu shortcut repaired (its exe was gone). Change this in
            ' Settings."
            Return If(report.Count = 0, String.Empty,
                      "Starting the Dashboard: " & String.Join("; ", report) & ". Change this in Settings.")
        End Function
    End Class
End Namespace
