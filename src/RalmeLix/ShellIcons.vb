' Turns file paths into icons through the shell's SHGetFileInfo. GetIcon returns bitmaps from a
' cache keyed by the path and the file's last write time, so a changed file gets a fresh icon.
' GetWindowIcon tries ExtractAssociatedIcon first, then the shell lookup, then the stock
' application icon. Each native icon handle from the shell is copied into a managed object and
' then destroyed.
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace RalmeLix
Public NotInheritable Class ShellIcons
    Private Const SHGFI_ICON As UInteger = &H100UI
    Private Const SHGFI_LARGEICON As UInteger = &H0UI
    ''' <summary>
    ''' Callers of GetIcon receive the same cached Bitmap instance on every hit for a key.
    ''' </summary>
    Private Shared ReadOnly Cache As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    Public Shared Function GetIcon(path As String) As Bitmap
        ' A missing or unreadable file gives ticks of 0. For example, "C:\App\a.exe|0" is one
        ' shared entry for every lookup while that file is absent.
        Dim cacheKey = path & "|" & GetChangeTicks(path).ToString()
        Dim cachedIcon As Bitmap = Nothing
        If Cache.TryGetValue(cacheKey, cachedIcon) Then Return cachedIcon

        Dim iconBitmap As Bitmap = Nothing
        Dim fileInfo As New SHFILEINFO()
        Try
            SHGetFileInfo(path, 0, fileInfo, CUInt(Marshal.SizeOf(fileInfo)), SHGFI_ICON Or SHGFI_LARGEICON)
            If fileInfo.hIcon <> IntPtr.Zero Then
                ' ToBitmap makes a separate bitmap, so the bitmap stays valid after the handle is
                ' destroyed in Finally.
                Using shellIcon = Icon.FromHandle(fileInfo.hIcon)
                    iconBitmap = shellIcon.ToBitmap()
                End Using
            End If
        Catch
            iconBitmap = Nothing
        Finally
            If fileInfo.hIcon <> IntPtr.Zero Then DestroyIcon(fileInfo.hIcon)
        End Try

        ' The fallback icon is cached too. A failed lookup is therefore not retried until the
        ' file's write time changes.
        If iconBitmap Is Nothing Then iconBitmap = SystemIcons.Application.ToBitmap()
        Cache(cacheKey) = iconBitmap
        Return iconBitmap
    End Function

    Public Shared Function GetWindowIcon(path As String) As Icon
        Try
            ' ExtractAssociatedIcon throws for missing or invalid paths. The empty Catch lets
            ' execution fall through to the shell lookup.
            Return Icon.ExtractAssociatedIcon(path)
        Catch
        End Try

        Dim fileInfo As New SHFILEINFO()
        Try
            SHGetFileInfo(path, 0, fileInfo, CUInt(Marshal.SizeOf(fileInfo)), SHGFI_ICON Or SHGFI_LARGEICON)
            If fileInfo.hIcon <> IntPtr.Zero Then
                Using shellIcon = Icon.FromHandle(fileInfo.hIcon)
                    ' Finally still runs after this Return and destroys the native handle. The
                    ' clone is what the caller keeps.
                    Return CType(shellIcon.Clone(), Icon)
                End Using
            End If
        Catch
        Finally
            If fileInfo.hIcon <> IntPtr.Zero Then DestroyIcon(fileInfo.hIcon)
        End Try

        Return SystemIcons.Application
    End Function

    ''' <summary>
    ''' The ticks serve only as a cache version for GetIcon.
    ''' </summary>
    Private Shared Function GetChangeTicks(path As String) As Long
        Try
            If IO.File.Exists(path) Then Return IO.File.GetLastWriteTimeUtc(path).Ticks
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Unicode and the fixed buffer lengths must match the native structure. Marshal.SizeOf, passed
    ''' as cbFileInfo, depends on them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function
End Class
End Namespace
