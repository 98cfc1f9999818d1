' Starts the application in one of two modes. If the command line starts with /install or
' /uninstall and carries at least three more arguments, it runs that package command through
' PackageInstaller.RunCommand and uses the result as the process exit code, with no window shown.
' Otherwise a named mutex allows one interactive instance per user. A second launch brings the
' existing window forward and exits.
Imports System.Runtime.InteropServices

Namespace RalmeLix
Public NotInheritable Class Program
    Private Const SW_RESTORE As Integer = 9

    Private Sub New()
    End Sub

    <STAThread()>
    Public Shared Sub Main()
        Dim arguments = Environment.GetCommandLineArgs()
        ' Element 0 is the executable path, so at least five elements are needed. For example,
        ' "app.exe /uninstall a b c" passes "/uninstall", "a", "b" and "c". The switch is matched
        ' case-insensitively.
        If arguments.Length >= 5 AndAlso (String.Equals(arguments(1), "/install", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(arguments(1), "/uninstall", StringComparison.OrdinalIgnoreCase)) Then
            Environment.ExitCode = PackageInstaller.RunCommand(arguments(1), arguments(2), arguments(3), arguments(4))
            Return
        End If

        Dim createdNew As Boolean
        ' The user name in the mutex name gives each user their own instance. The Using block
        ' keeps the mutex alive for the whole of Application.Run. If createdNew is False, another
        ' process for the same user has already created it.
        Using instanceMutex = New Threading.Mutex(initiallyOwned:=True, name:="RalmeLix_" & Environment.UserName, createdNew:=createdNew)
            If Not createdNew Then
                ActivateRunningInstance()
                Return
            End If

            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New DashboardForm())
        End Using
    End Sub

    Private Shared Sub ActivateRunningInstance()
        Dim currentProcess = Process.GetCurrentProcess()
        ' Processes are matched by name. The current process and any without a main window are
        ' skipped. Only the first match is restored and brought forward.
        For Each runningProcess In Process.GetProcessesByName(currentProcess.ProcessName)
            If runningProcess.Id <> currentProcess.Id AndAlso runningProcess.MainWindowHandle <> IntPtr.Zero Then
                ShowWindow(runningProcess.MainWindowHandle, SW_RESTORE)
                SetForegroundWindow(runningProcess.MainWindowHandle)
                Exit For
            End If
        Next
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function
End Class
End Namespace
