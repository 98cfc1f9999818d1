' Stand-in for the Windows Script Host shell object (WScript.Shell), which makes and reads .lnk
' shortcuts through COM on Windows. There is no COM here: CreateObject("WScript.Shell") finds this
' class by its ProgId, so ShortcutFiles and AppShortcuts run unchanged. A shortcut is kept as plain
' Key=value text instead of the Windows .lnk format.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace RalmeLix

<ProgId("WScript.Shell")>
Public Class WScriptShell
    ''' <summary>The shortcut at path: its saved values when the file exists, else empty ones.</summary>
    Public Function CreateShortcut(ByVal path As String) As WScriptShortcut
        Return New WScriptShortcut(path)
    End Function
End Class

Public Class WScriptShortcut
    Private ReadOnly m_Path As String

    Public Property TargetPath As String = String.Empty
    Public Property Arguments As String = String.Empty
    Public Property WorkingDirectory As String = String.Empty
    Public Property IconLocation As String = String.Empty
    Public Property Description As String = String.Empty

    Public Sub New(ByVal path As String)
        m_Path = path
        Try
            ' A missing or unreadable file leaves every value empty, like a broken link.
            Dim values = PackageInstaller.ParseIni(File.ReadAllText(path))
            Dim value As String = Nothing
            If values.TryGetValue("TargetPath", value) Then TargetPath = value
            If values.TryGetValue("Arguments", value) Then Arguments = value
            If values.TryGetValue("WorkingDirectory", value) Then WorkingDirectory = value
            If values.TryGetValue("IconLocation", value) Then IconLocation = value
            If values.TryGetValue("Description", value) Then Description = value
        Catch
        End Try
    End Sub

    Public Sub Save()
        File.WriteAllLines(m_Path, {"TargetPath=" & TargetPath, "Arguments=" & Arguments, "WorkingDirectory=" & WorkingDirectory,
                                    "IconLocation=" & IconLocation, "Description=" & Description})
    End Sub
End Class

End Namespace
