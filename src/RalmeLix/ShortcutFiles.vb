' Creates and reads Windows shortcut files. .lnk files go through the WScript.Shell COM object,
' with late-bound member calls on Object. .url files are written and read as plain text. New names
' pass through SafeFileName and UniquePath, so an existing file or folder is never overwritten.
' Each operation creates its own shell object and releases it in Finally.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace RalmeLix
Public NotInheritable Class ShortcutFiles
    Private Sub New()
    End Sub

    Public Shared Function CreateLink(folder As String, name As String, target As String, Optional arguments As String = "") As String
        Dim linkPath = UniquePath(folder, name, ".lnk")
        ' The shell object is released in Finally even if CreateShortcut or Save throws.
        Dim shell = CreateObject("WScript.Shell")
        Try
            Dim link = shell.CreateShortcut(linkPath)
            link.TargetPath = target
            If Not String.IsNullOrWhiteSpace(arguments) Then link.Arguments = arguments.Trim()
            ' A folder target becomes its own working directory; a file target uses its containing
            ' folder. A bare name such as "notepad.exe" gives an empty directory, so the property
            ' is left unset.
            Dim workingDirectory = If(Directory.Exists(target), target, Path.GetDirectoryName(target))
            If Not String.IsNullOrEmpty(workingDirectory) Then link.WorkingDirectory = workingDirectory
            link.Save()
            If Marshal.IsComObject(link) Then Marshal.FinalReleaseComObject(link)
        Finally
            If Marshal.IsComObject(shell) Then Marshal.FinalReleaseComObject(shell)
        End Try
        Return linkPath
    End Function

    ''' <summary>
    ''' Replaces the arguments on an existing link. Whitespace-only input clears them. Arguments
    ''' must not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Shared Sub SetLinkArguments(linkPath As String, arguments As String)
        Dim shell = CreateObject("WScript.Shell")
        Try
            Dim link = shell.CreateShortcut(linkPath)
            link.Arguments = arguments.Trim()
            link.Save()
            If Marshal.IsComObject(link) Then Marshal.FinalReleaseComObject(link)
        Finally
            If Marshal.IsComObject(shell) Then Marshal.FinalReleaseComObject(shell)
        End Try
    End Sub

    Public Shared Function CreateWebLink(folder As String, name As String, url As String) As String
        Dim path = UniquePath(folder, name, ".url")
        ' Writes a minimal InternetShortcut section. With ASCII encoding, characters outside ASCII
        ' are written as '?'.
        File.WriteAllText(path, "[InternetShortcut]" & Environment.NewLine & "URL=" & url & Environment.NewLine, System.Text.Encoding.ASCII)
        Return path
    End Function

    ''' <summary>
    ''' Any exception gives an empty string, and a Nothing TargetPath maps to an empty string as
    ''' well.
    ''' </summary>
    Public Shared Function GetLinkTarget(linkPath As String) As String
        Try
            Dim shell = CreateObject("WScript.Shell")
            Try
                Dim link = shell.CreateShortcut(linkPath)
                Dim target As String = link.TargetPath
                If Marshal.IsComObject(link) Then Marshal.FinalReleaseComObject(link)
                Return If(target, String.Empty)
            Finally
                If Marshal.IsComObject(shell) Then Marshal.FinalReleaseComObject(shell)
            End Try
        Catch
            Return String.Empty
        End Try
    End Function

    Public Shared Function GetUrl(urlPath As String) As String
        Try
            ' The first line starting with "URL=" wins, whatever section it sits in. An unreadable
            ' file gives an empty string.
            For Each line In File.ReadAllLines(urlPath)
                If line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase) Then
                    Return line.Substring(4).Trim()
                End If
            Next
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Collisions with both files and folders count. For example, if "App.lnk" and "App (2).lnk"
    ''' exist, the loop tries those two and returns "App (3).lnk".
    ''' </summary>
    Public Shared Function UniquePath(folder As String, name As String, extension As String) As String
        Dim safeName = SafeFileName(name)
        Dim candidatePath = Path.Combine(folder, safeName & extension)
        Dim index = 2
        While File.Exists(candidatePath) OrElse Directory.Exists(candidatePath)
            candidatePath = Path.Combine(folder, safeName & " (" & index.ToString() & ")" & extension)
            index += 1
        End While
        Return candidatePath
    End Function

    Public Shared Function SafeFileName(name As String) As String
        Dim invalid = Path.GetInvalidFileNameChars()
        ' Each invalid character becomes '_', and then surrounding whitespace and trailing dots
        ' are removed. For example, "a:b. " becomes "a_b. ", then "a_b.", then "a_b". A name that
        ' is Nothing, blank or only dots gives "Shortcut".
        Dim safeName = New String(If(name, String.Empty).Select(Function(character) If(invalid.Contains(character), "_"c, character)).ToArray()).Trim().TrimEnd("."c)
        Return If(safeName.Length = 0, "Shortcut", safeName)
    End Function
End Class
End Namespace
