Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Namespace RalmeLix
''' <summary>
''' This computer's identity for a licence request (Windows user, computer, Machine ID), the
''' mail that carries it, and the ZenviNor Licensed Loader script that comes with the Dashboard.
''' </summary>
Public NotInheritable Class MachineInfo

    Private Const LoaderFileName As String = "LicensedLoader.vb"

    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The signed-in Windows user as DOMAIN\user.</summary>
    Public Shared Function GetWindowsUser() As String
        Return Environment.UserDomainName & "\" & Environment.UserName
    End Function

    ''' <summary>
    ''' The Machine ID a licence is bound to: the first 16 bytes of the SHA-256 of the Windows
    ''' machine GUID (or, where that can't be read, of the computer name) as 32 upper-case hex
    ''' digits. It is the same for every user and every start of this computer.
    ''' </summary>
    Public Shared Function GetMachineId() As String
        Dim identity = ReadMachineGuid()
        If identity.Length = 0 Then identity = Environment.MachineName
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(identity)), 0, 16).Replace("-", String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' The 64-bit view is read even from a 32-bit process, where the redirected view holds no
    ''' MachineGuid. Empty when the value is missing or can't be read.
    ''' </summary>
    Private Shared Function ReadMachineGuid() As String
        Try
            Using hive = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using key = hive.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    If key IsNot Nothing Then Return Convert.ToString(key.GetValue("MachineGuid", String.Empty)).Trim()
                End Using
            End Using
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>The lines that Copy and Send by mail hand over, one fact a line.</summary>
    Public Shared Function GetInfoLines(ByVal settings As DashboardSettings) As List(Of String)
        Return New List(Of String) From {
            "Company: " & If(String.IsNullOrWhiteSpace(settings.CompanyName), "not set", settings.CompanyName.Trim()),
            "Windows user: " & GetWindowsUser(),
            "Computer: " & Environment.MachineName,
            "Machine ID: " & GetMachineId(),
            "Dashboard version: " & GetType(MachineInfo).Assembly.GetName().Version.ToString(3)
        }
    End Function

    ''' <summary>The Licensed Loader script next to the running Dashboard; the file may be missing.</summary>
    Public Shared Function GetLoaderPath() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LoaderFileName)
    End Function

    ''' <summary>
    ''' The first version number (digits joined by dots) after the word Version in the script, for
    ''' example "1.4.2" from "' Version 1.4.2"; empty when there is none or the file can't be read.
    ''' </summary>
    Public Shared Function ReadLoaderVersion(ByVal path As String) As String
        Try
            Return Regex.Match(File.ReadAllText(path), "\bVersion\b[^0-9\r\n]*(\d+(?:\.\d+)+)", RegexOptions.IgnoreCase).Groups(1).Value
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A mailto: URI to the licence address with the copy address in CC and the info lines as the
    ''' body. Every part is escaped, so spaces, line breaks and ampersands survive.
    ''' </summary>
    Public Shared Function BuildMailUri(ByVal settings As DashboardSettings) As String
        Dim company = If(String.IsNullOrWhiteSpace(settings.CompanyName), "company not set", settings.CompanyName.Trim())
        Return "mailto:" & Uri.EscapeDataString(settings.LicenseMailTo) &
            "?cc=" & Uri.EscapeDataString(DashboardSettings.LicenseMailCc) &
            "&subject=" & Uri.EscapeDataString("ZenviNor license request: " & company) &
            "&body=" & Uri.EscapeDataString(String.Join(vbCrLf, GetInfoLines(settings)))
    End Function

End Class
End Namespace
