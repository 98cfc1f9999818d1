' Holds the dashboard's user settings as plain properties, stores them as a key=value text file
' under the user's application-data folder, and turns launch at logon on or off through a per-user
' registry Run value. Load starts from the property defaults, fills ProgramFolders from a fixed
' default folder only when that folder exists, then overrides each recognized key found in the
' file, while Save rewrites every key at once. Folder lists are kept as semicolon-separated text
' and split on demand by SplitFolders. Collapsed group keys live in one pipe-separated string that
' the collapse helpers parse and rebuild on every call.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Namespace RalmeLix

Public Class DashboardSettings

    Public Const ProgramTitle As String = "RalmeLix"

    Private Const RunKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const RunValueName As String = "RalmeLix"
    Private Const DefaultProgramFolder As String = "D:\ZenviNor\SynologyDrive\ZenviNor Industry\Scripts\3 Paid exe"
    Public Const DefaultLicenseMailTo As String = "info@company.example"
    Public Const LicenseMailCc As String = "licenses.copy@company.example"

    Public Property ShortcutsFolder As String = String.Empty
    ''' <summary>
    ''' Stored raw; environment variables are expanded only when the text is read back through
    ''' SplitFolders.
    ''' </summary>
    Public Property ProgramFolders As String = String.Empty
    Public Property EplanFolders As String = "C:\Program Files\EPLAN;C:\Program Files (x86)\EPLAN"
    Public Property InstallFolder As String = String.Empty
    Public Property CompanyName As String = String.Empty
    Public Property LicenseMailTo As String = DefaultLicenseMailTo
    Public Property ShowPrograms As Boolean = True
    Public Property ShowEplan As Boolean = True
    Public Property AlwaysOnTop As Boolean = False
    Public Property SingleClickStart As Boolean = False
    ''' <summary>
    ''' Pipe-separated group keys: GetCollapsedKeys parses this string and SetCollapsed rebuilds it.
    ''' </summary>
    Public Property CollapsedGroups As String = String.Empty
    Public Property WindowBounds As String = String.Empty
    Public Property AppShortcutsCreated As Boolean = False

    Public Shared Function GetSettingsFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenviNor", "Dashboard")
    End Function

    Public Shared Function GetSettingsFile() As String
        Return Path.Combine(GetSettingsFolder(), "Dashboard.ini")
    End Function

    Public Shared Function Load() As DashboardSettings
        Dim settings As New DashboardSettings
        ' The default is applied before the file check, so a first run with no file still gets the
        ' folder if it exists. A ProgramFolders line in the file replaces it, even when its value
        ' is empty.
        settings.ProgramFolders = If(Directory.Exists(DefaultProgramFolder), DefaultProgramFolder, String.Empty)
        If Not File.Exists(GetSettingsFile()) Then
            Return settings
        End If
        ' Lines with no "=", with "=" as the first character, or whose first non-blank character
        ' is ";" are skipped. The value is everything after the first "=", so it may itself
        ' contain "=". Keys are trimmed and compared case-insensitively, unknown keys are ignored,
        ' and a repeated key ends with its last value. For example, "  ShowEplan = false " gives
        ' the key "showeplan" and the value "false".
        For Each line In File.ReadAllLines(GetSettingsFile())
            Dim equals = line.IndexOf("="c)
            If equals > 0 AndAlso Not line.TrimStart().StartsWith(";", StringComparison.Ordinal) Then
                Dim value = line.Substring(equals + 1).Trim()
                Select Case line.Substring(0, equals).Trim().ToLowerInvariant()
                    Case "shortcutsfolder" : settings.ShortcutsFolder = value
                    Case "programfolders" : settings.ProgramFolders = value
                    Case "eplanfolders" : settings.EplanFolders = value
                    Case "installfolder" : settings.InstallFolder = value
                    Case "companyname" : settings.CompanyName = value
                    ' An empty value, or one equal to LicenseMailCc in any case, falls back to
                    ' DefaultLicenseMailTo, so the loaded To address never equals the Cc address.
                    Case "licensemailto" : settings.LicenseMailTo = If(value.Length > 0 AndAlso Not String.Equals(value, LicenseMailCc, StringComparison.OrdinalIgnoreCase), value, DefaultLicenseMailTo)
                    ' Boolean.TryParse accepts only "True"/"False" (any case). Anything else, such
                    ' as "1" or "yes", yields the default passed for that key.
                    Case "showprograms" : settings.ShowPrograms = ParseBoolean(value, True)
                    Case "showeplan" : settings.ShowEplan = ParseBoolean(value, True)
                    Case "alwaysontop" : settings.AlwaysOnTop = ParseBoolean(value, False)
                    Case "singleclickstart" : settings.SingleClickStart = ParseBoolean(value, False)
                    Case "collapsedgroups" : settings.CollapsedGroups = value
                    Case "windowbounds" : settings.WindowBounds = value
                    Case "appshortcutscreated" : settings.AppShortcutsCreated = ParseBoolean(value, False)
                End Select
            End If
        Next
        Return settings
    End Function

    Public Sub Save()
        ' The first line starts with ";" so Load skips it. Booleans are written through ToString
        ' as "True"/"False", which ParseBoolean reads back. Surrounding spaces in values are lost
        ' on the next Load because it trims them.
        Dim lines As New List(Of String) From {
            "; RalmeLix settings (folders separated by ;)",
            "ShortcutsFolder=" & ShortcutsFolder,
            "ProgramFolders=" & ProgramFolders,
            "EplanFolders=" & EplanFolders,
            "InstallFolder=" & InstallFolder,
            "CompanyName=" & (If(CompanyName, String.Empty)).Trim(),
            "LicenseMailTo=" & (If(LicenseMailTo, String.Empty)).Trim(),
            "ShowPrograms=" & ShowPrograms.ToString(),
            "ShowEplan=" & ShowEplan.ToString(),
            "AlwaysOnTop=" & AlwaysOnTop.ToString(),
            "SingleClickStart=" & SingleClickStart.ToString(),
            "CollapsedGroups=" & (If(CollapsedGroups, String.Empty)),
            "WindowBounds=" & WindowBounds,
            "AppShortcutsCreated=" & AppShortcutsCreated.ToString()
        }
        ' The folder must exist before the first write. CreateDirectory does nothing if it is
        ' already there. The whole file is replaced, and UTF8Encoding(False) writes no byte order
        ' mark.
        Directory.CreateDirectory(GetSettingsFolder())
        File.WriteAllLines(GetSettingsFile(), lines.ToArray(), New UTF8Encoding(False))
    End Sub

    Public Function Clone() As DashboardSettings
        ' A shallow copy is enough because every instance property is a String or a Boolean, so
        ' editing the copy leaves the original unchanged. The shared StartWithWindows state is not
        ' copied.
        Return DirectCast(MemberwiseClone(), DashboardSettings)
    End Function

    Public Function GetWindowTitle() As String
        ' A blank or whitespace-only company name falls back to ProgramTitle. Otherwise the
        ' trimmed name gets " Dashboard" appended, so " Example " becomes "Example Dashboard".
        If Not String.IsNullOrWhiteSpace(CompanyName) Then
            Return CompanyName.Trim() & " Dashboard"
        End If
        Return ProgramTitle
    End Function

    ''' <summary>
    ''' Split a folder setting into cleaned-up, de-duplicated, environment expanded entries.
    ''' </summary>
    Public Shared Function SplitFolders(ByVal text As String) As List(Of String)
        ' Each part is trimmed, then expanded. Empty parts are dropped, and duplicates are removed
        ' ignoring case while the first occurrence keeps its place. For example, "c:\a;
        ' ;C:\A;d:\b" gives ["c:\a", "d:\b"].
        Return (If(text, String.Empty)).Split(";"c).
            Select(Function(part) Environment.ExpandEnvironmentVariables(part.Trim())).
            Where(Function(part) part.Length > 0).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' The install folder (InstallFolder setting), or the default install folder when none is set.
    ''' </summary>
    Public Function GetInstallFolder() As String
        Dim configured = Environment.ExpandEnvironmentVariables((If(InstallFolder, String.Empty)).Trim())
        ' A blank or whitespace-only setting yields PackageInstaller.DefaultInstallFolder().
        Return If(configured.Length > 0, configured, PackageInstaller.DefaultInstallFolder())
    End Function

    Public Function GetCollapsedKeys() As HashSet(Of String)
        ' Empty segments are dropped, so an empty string gives an empty set. The comparer makes
        ' "Tools" and "tools" the same key.
        Return New HashSet(Of String)((If(CollapsedGroups, String.Empty)).Split("|"c).Where(Function(key) key.Length > 0), StringComparer.OrdinalIgnoreCase)
    End Function

    Public Function IsCollapsed(ByVal key As String) As Boolean
        ' Parses the string on every call, so the result always reflects the current
        ' CollapsedGroups text.
        Return GetCollapsedKeys().Contains(key)
    End Function

    Public Sub SetCollapsed(ByVal key As String, ByVal collapsed As Boolean)
        Dim keys = GetCollapsedKeys()
        If collapsed Then
            keys.Add(key)
        Else
            keys.Remove(key)
        End If
        ' Sorting makes the stored text the same whatever order groups were toggled in. Adding a
        ' key that is already present, or removing one that is absent, changes nothing. For
        ' example, starting from "b|A", SetCollapsed("c", True) stores "A|b|c".
        CollapsedGroups = String.Join("|", keys.OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase))
    End Sub

    Public Function GetShortcutsFolder() As String
        Return Environment.ExpandEnvironmentVariables((If(ShortcutsFolder, String.Empty)).Trim())
    End Function

    Private Shared Function ParseBoolean(ByVal value As String, ByVal defaultValue As Boolean) As Boolean
        Dim parsed As Boolean
        If Boolean.TryParse(value, parsed) Then Return parsed
        Return defaultValue
    End Function

#Region " StartWithWindows via the registry (HKCU\SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION\RUN) "

    ''' <summary>
    ''' True when the Run value exists and is non-blank after trimming. Setting it registers or
    ''' removes the running executable's path.
    ''' </summary>
    Public Shared Property StartWithWindows As Boolean
        Get
            Return GetStartWithWindowsTarget().Length > 0
        End Get
        Set(ByVal value As Boolean)
            SetStartWithWindows(value, Application.ExecutablePath)
        End Set
    End Property

    Private Shared Function GetRunKeyPath() As String
        ' When non-empty, this environment variable replaces the standard Run key path under HKCU
        ' for both reading and writing.
        Dim parameterizedPath = Environment.GetEnvironmentVariable("RALMELIX_RUNKEY")
        If Not String.IsNullOrEmpty(parameterizedPath) Then
            Return parameterizedPath
        End If
        Return RunKeyPath
    End Function

    Public Shared Function GetStartWithWindowsTarget() As String
        Using key = Registry.CurrentUser.OpenSubKey(GetRunKeyPath())
            If key Is Nothing Then Return String.Empty
            ' A missing value reads as empty. Surrounding whitespace and double quotes are
            ' stripped, so the quoted path written by SetStartWithWindows reads back bare.
            Return Convert.ToString(key.GetValue(RunValueName, String.Empty)).Trim().Trim(""""c)
        End Using
    End Function

    Public Shared Sub SetStartWithWindows(ByVal enabled As Boolean, ByVal exePath As String)
        ' CreateSubKey opens the key writable and creates it if it is missing, even when
        ' disabling. The value is deleted only when present because DeleteValue throws for a
        ' missing name. The path is quoted so that spaces survive the Run command line.
        Using key = Registry.CurrentUser.CreateSubKey(GetRunKeyPath())
            If enabled Then
                key.SetValue(RunValueName, """" & exePath & """")
            ElseIf key.GetValue(RunValueName) IsNot Nothing Then
                key.DeleteValue(RunValueName)
            End If
        End Using
    End Sub

#End Region

End Class

End Namespace
