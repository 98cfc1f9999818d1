' Shows a themed help dialog and runs the update flow: ShowUpdates reads lifecycle.config and
' downloads the update document off the UI thread through DownloadText. ValidateUpdate checks that
' document before versions are compared. If the user agrees, DownloadPackage streams the package
' into a .partial file, VerifyPackage checks its signed size and SHA-256 hash, and only then is
' the file moved to its final name. Every HTTP request is built by Request, and every body passes
' through CopyBounded, which caps bytes and elapsed time. The theme and the license gate are found
' at run time by type name through reflection on this assembly.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading.Tasks
Imports System.Web.Script.Serialization
Imports System.Windows.Forms

Namespace ZenviNorLifecycle
Public NotInheritable Class ProductLifecycle
    ''' <summary>
    ''' The private constructor prevents instances, so all members are used as Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Displays the product's main help text in the central theme-managed
    ' secondary window.
    Public Shared Sub ShowHelp(owner As IWin32Window, productId As String, version As String, helpText As String)
        ' The dialog is modal, so the Using block disposes it only after ShowDialog returns.
        Using dialog As New Form()
            Dim theme As Type = Nothing
            Dim helpBox As TextBox
            Dim content As Panel
            Dim close As Button
            Dim footer As Control

            ' Central source theme of the product. It is intentionally resolved by
            ' reflection here so that the identical file can live linked/shared in
            ' both projects without adding a second source-theme definition.
            For Each t As Type In GetType(ProductLifecycle).Assembly.GetTypes()
                ' The first type with this simple name wins, whatever its namespace.
                If t.Name = "ZenvinorUiTheme" Then
                    theme = t
                    Exit For
                End If
            Next

            ' Fails before any window is shown, because ShowHelp has no fallback appearance.
            If theme Is Nothing Then
                Throw New InvalidOperationException("The ZenviNor UI theme is missing from this product.")
            End If

            ' GetMethod looks up by name alone, so ApplyDialogBase must be a public Shared method
            ' with a unique name; otherwise GetMethod returns Nothing or throws
            ' AmbiguousMatchException.
            theme.GetMethod("ApplyDialogBase").Invoke(Nothing, New Object() {dialog, productId & " - Help", 850, 600})

            ' The header is built from the arguments: productId "X" and version "1.2" give "X
            ' v1.2", then a blank line, then helpText.
            helpBox = New TextBox With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Vertical,
                .WordWrap = True,
                .Text = productId & " v" & version & Environment.NewLine & Environment.NewLine & helpText,
                .BackColor = Color.FromArgb(30, 30, 30),
                .ForeColor = Color.Gainsboro,
                .BorderStyle = BorderStyle.None,
                .Font = New Font("Segoe UI", 10)
            }

            content = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
            content.Controls.Add(helpBox)
            dialog.Controls.Add(content)

            close = CType(theme.GetMethod("CreateButton").Invoke(Nothing, New Object() {"Close", False}), Button)
            ' The Cancel result lets a click close the modal dialog, and CancelButton below maps
            ' Esc to the same button.
            close.DialogResult = DialogResult.Cancel
            footer = CType(theme.GetMethod("CreateFooter").Invoke(Nothing, New Object() {New Button() {close}}), Control)
            dialog.Controls.Add(footer)
            dialog.CancelButton = close
            ' Focus starts on Close, so Enter or Space dismisses the help at once.
            dialog.ActiveControl = close
            dialog.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>
    ''' Checks each field the update flow later reads (Version, PackageUrl, PackageBytes,
    ''' PackageSha256, Notes), so DownloadPackage and ShowUpdates can rely on them. Returns the
    ''' parsed document unchanged or throws.
    ''' </summary>
    Shared Function ValidateUpdate(signedText As String, productId As String, currentVersion As String, now As Date) As Dictionary(Of String, Object)
        Dim update = SignedDocuments.Read(signedText, "Update")
        If SignedDocuments.Text(update, "Product", False) <> productId Then Throw New InvalidDataException("Update belongs to a different product.")
        ' These two calls act as format checks only, and their results are discarded.
        SignedDocuments.ProductVersion(currentVersion)
        SignedDocuments.ProductVersion(SignedDocuments.Text(update, "Version", False))
        If SignedDocuments.Text(update, "Channel", False) <> "stable" _
           OrElse SignedDocuments.Text(update, "Format", False) <> "Zip" Then Throw New InvalidDataException("Unsupported update channel or package format.")
        If SignedDocuments.Text(update, "Runtime", False) <> "net48" Then Throw New InvalidDataException("This update does not support the running runtime.")
        ' The validity window is half-open, ReleasedAt <= now < ExpiresAt. With now at noon, an
        ' update released at noon is accepted, but one expiring at noon is already rejected.
        If SignedDocuments.UtcDate(update, "ReleasedAt", False).Value > now OrElse SignedDocuments.UtcDate(update, "ExpiresAt", False).Value <= now Then Throw New InvalidDataException("Update metadata is not currently valid.")
        SecureUri(SignedDocuments.Text(update, "PackageUrl", False))
        ' The result is discarded; the call rejects sizes outside 1..Integer.MaxValue, so the
        ' later CopyBounded limit fits an Integer.
        SignedDocuments.Number(update, "PackageBytes", 1, Integer.MaxValue)
        ' Requires exactly 64 lowercase hex digits, with \A and \z anchoring the whole string, so
        ' VerifyPackage's lowercased hash can match it.
        If Not System.Text.RegularExpressions.Regex.IsMatch(SignedDocuments.Text(update, "PackageSha256", False), "\A[a-f0-9]{64}\z") Then Throw New InvalidDataException("Invalid package hash.")
        ' Read only to require that Notes is present, because ShowUpdates shows it to the user.
        SignedDocuments.Text(update, "Notes", False)
        Return update
    End Function

    Shared Function SecureUri(value As String) As Uri
        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(value, UriKind.Absolute, uri) OrElse uri.Scheme <> Uri.UriSchemeHttps OrElse uri.UserInfo.Length > 0 OrElse uri.Fragment.Length > 0 Then Throw New InvalidDataException("An HTTPS URL without credentials or fragment is required.")
        Return uri
    End Function

    Private Shared Function Request(url As Uri) As HttpWebRequest
        Dim r = DirectCast(WebRequest.Create(url), HttpWebRequest)
        ' With redirects off, a 3xx reply comes back as-is and then fails the callers' 200 check.
        r.AllowAutoRedirect = False
        ' Timeout bounds the wait for a response, and ReadWriteTimeout bounds each stream read,
        ' both at 15 s.
        r.Timeout = 15000
        r.ReadWriteTimeout = 15000
        Return r
    End Function

    ''' <summary>
    ''' The body of the text document is capped at 2097152 bytes (2 MiB) and 30 s in total.
    ''' </summary>
    Shared Function DownloadText(url As Uri) As String
        Using response = DirectCast(Request(url).GetResponse(), HttpWebResponse)
            If response.StatusCode <> HttpStatusCode.OK Then Throw New IOException("Unexpected HTTP status: " & response.StatusCode.ToString())
            Using input = response.GetResponseStream(), buffer As New MemoryStream()
                CopyBounded(input, buffer, 2097152, TimeSpan.FromSeconds(30))
                ' The throwing decoder turns invalid UTF-8 into an exception instead of silently
                ' replacing bytes.
                Return New UTF8Encoding(False, True).GetString(buffer.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Copies in chunks of 65536 bytes, checking time before each read and size before each write.
    ''' With the 2 MiB text limit and full reads, 32 chunks reach exactly 2097152 and pass; a 33rd
    ''' chunk makes 2162688 and throws before any of it is written. The time check runs only between
    ''' reads, so a single slow read can overrun the duration by up to ReadWriteTimeout.
    ''' </summary>
    Private Shared Sub CopyBounded(input As Stream, output As Stream, limit As Integer, duration As TimeSpan)
        Dim bytes(65535) As Byte, total = 0L, sw = Stopwatch.StartNew()
        Do
            If sw.Elapsed > duration Then Throw New TimeoutException("Download exceeded its overall time limit.")
            Dim read = input.Read(bytes, 0, bytes.Length)
            ' A zero-byte read marks the end of the stream.
            If read = 0 Then Exit Do
            total += read
            If total > limit Then Throw New InvalidDataException("Download exceeds the signed/configured size limit.")
            output.Write(bytes, 0, read)
        Loop
    End Sub

    Shared Sub DownloadPackage(update As Dictionary(Of String, Object), destination As String)
        Dim size = SignedDocuments.Number(update, "PackageBytes", 1, Integer.MaxValue), temporary = destination & ".partial", failure As Exception = Nothing
        Try
            Using response = DirectCast(Request(SecureUri(SignedDocuments.Text(update, "PackageUrl", False))).GetResponse(), HttpWebResponse)
                If response.StatusCode <> HttpStatusCode.OK Then Throw New IOException("Unexpected HTTP status: " & response.StatusCode.ToString())
                ' CreateNew throws if a .partial file already exists, so leftover data is never
                ' appended to or overwritten.
                Using input = response.GetResponseStream(), output As New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    ' The limit is the signed PackageBytes, so an oversized body stops at the
                    ' first chunk that crosses it; a short body passes here and fails in
                    ' VerifyPackage.
                    CopyBounded(input, output, size, TimeSpan.FromMinutes(5))
                End Using
            End Using
            VerifyPackage(update, temporary)
            ' Runs only after verification, so the destination name never holds an unchecked file.
            ' File.Move throws if the destination already exists.
            File.Move(temporary, destination)
        Catch ex As Exception
            ' Captured so the Finally block can tell CleanupFile whether the download failed;
            ' Nothing means success.
            failure = ex
            Throw
        Finally
            ' Runs on success and on failure alike; after a successful Move the .partial path no
            ' longer exists.
            SignedDocuments.CleanupFile(temporary, failure)
        End Try
    End Sub

    Shared Sub VerifyPackage(update As Dictionary(Of String, Object), path As String)
        ' Size is checked first, so a truncated file fails with a clear message before any
        ' hashing.
        If New FileInfo(path).Length <> SignedDocuments.Number(update, "PackageBytes", 1, Integer.MaxValue) Then Throw New InvalidDataException("Update download is incomplete.")
        Using sha = SHA256.Create(), input = File.OpenRead(path)
            ' BitConverter.ToString gives uppercase, dash-separated pairs such as "AB-01", which
            ' become "ab01" here to match the signed lowercase format.
            If BitConverter.ToString(sha.ComputeHash(input)).Replace("-", String.Empty).ToLowerInvariant() <> SignedDocuments.Text(update, "PackageSha256", False) Then Throw New CryptographicException("Update package hash mismatch.")
        End Using
    End Sub

    ' Check, reporting, download and installation preparation are deliberately
    ' coherent actions, because the Dashboard is the system's only update owner.
    Public Shared Async Sub ShowUpdates(owner As IWin32Window, productId As String, version As String)
        ' The config is looked up in the application's base directory, and its absence is a normal
        ' state rather than an error.
        Dim configPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lifecycle.config")
        If Not File.Exists(configPath) Then
            MessageBox.Show(owner,
                "Online updates are not configured. No update server is active for this installation." & Environment.NewLine &
                "Installed: " & productId & " v" & version & Environment.NewLine &
                "You can still install ZenviNor ZIP packages manually through the Dashboard.",
                "ZenviNor updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Everything inside this Try, including reflection, network and validation failures,
            ' is reported through the one error box below.
            Dim cfg = SignedDocuments.Read(File.ReadAllText(configPath), "Deployment")
            If DateTime.UtcNow > SignedDocuments.UtcDate(cfg, "ExpiresAt", False).Value Then Throw New InvalidDataException("The deployment configuration (lifecycle.config) expired on " & SignedDocuments.UtcDate(cfg, "ExpiresAt", False).Value.ToString("yyyy-MM-dd") & "; a newly signed one is needed.")
            If SignedDocuments.Text(cfg, "Product", False) <> productId Then Throw New InvalidDataException("lifecycle.config is signed for """ & SignedDocuments.Text(cfg, "Product", False) & """, but this program is """ & productId & """.")
            Dim updateUri = SecureUri(SignedDocuments.Text(cfg, "UpdateUrl", False))
            ' Network work runs on the thread pool, and in WinForms the await resumes on the UI
            ' thread, so the later message boxes use owner from that thread.
            Dim updateText = Await Task.Run(Function() DownloadText(updateUri))
            Dim update = ValidateUpdate(updateText, productId, version, DateTime.UtcNow)
            Dim updateVersion = SignedDocuments.Text(update, "Version", False)
            ' The statements after the colon belong to the single-line If, so Return happens only
            ' when the offered version is not newer; equal versions count as no update.
            If SignedDocuments.ProductVersion(updateVersion) <= SignedDocuments.ProductVersion(version) Then MessageBox.Show(owner, "No newer version is available." & Environment.NewLine & productId & " v" & version, "ZenviNor updates", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return

            Dim types = GetType(ProductLifecycle).Assembly.GetTypes()
            ' The loop does not stop at the first match, so every type named LicenseService that
            ' has this public Shared gate is called. A gate that throws surfaces as
            ' TargetInvocationException and ends the flow in the Catch before the user is asked
            ' anything.
            For Each t In types
                If t.Name = "LicenseService" Then
                    Dim gate = t.GetMethod("CheckLifecycleUpdateRights", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    If gate IsNot Nothing Then gate.Invoke(Nothing, New Object() {update})
                End If
            Next

            ' The default button is No, so pressing Enter declines the download.
            If MessageBox.Show(owner, productId & " v" & updateVersion & " is available." & Environment.NewLine & Environment.NewLine & SignedDocuments.Text(update, "Notes", False) & Environment.NewLine & Environment.NewLine & "Download the authenticated package? Installation is a separate confirmation in the Dashboard. Close the old program before installing; active jobs will not be stopped.", "ZenviNor updates", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            ' A fresh folder named by a GUID in "N" format (32 hex digits) for each download keeps
            ' CreateNew and File.Move from colliding with earlier downloads.
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ZenviNor", "Downloads", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            Dim target = Path.Combine(folder, productId & "_" & updateVersion & ".zip")
            ' Awaited so that package download failures reach the same Catch.
            Await Task.Run(Sub() DownloadPackage(update, target))
            MessageBox.Show(owner, "Verified update package downloaded:" & Environment.NewLine & target & Environment.NewLine & Environment.NewLine & "Install this ZIP with the RalmeLix after closing the old program. The Dashboard asks for confirmation and refuses an installation that is in use. Your data is not changed by downloading.", "ZenviNor updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Opens the download folder in Explorer for the separate install step.
            Process.Start(New ProcessStartInfo("explorer.exe", folder) With {.UseShellExecute = True})
        Catch ex As Exception
            ' ex.ToString() includes the stack trace and any inner exceptions.
            MessageBox.Show(owner, "Update check/download failed; nothing was installed." & Environment.NewLine & ex.ToString(), "ZenviNor updates", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
End Namespace
