' Builds a modal dialog that shows this computer's identity and the location of a loader script,
' with buttons to copy the info, start a mail, or open Explorer at the script. Open wraps Create
' and disposes the form when the dialog closes. Create builds every control from one settings
' object and wires the click handlers as closures over local controls and values it computed while
' building. The loader path and whether the file exists are checked only once, at build time, so
' the buttons' enabled state does not follow later file changes. CopyText, SendMail and OpenFolder
' catch their own exceptions, so no click handler lets one escape.
Imports System.IO

Namespace RalmeLix
    ''' <summary>
    ''' Shows this machine's identity (company, Windows user, computer and Machine ID)
    ''' for a license request, and the path of the licensed loader script for EPLAN.
    ''' The user can copy the info, send it by mail, or open the loader's folder.
    ''' </summary>
    Public NotInheritable Class MachineLoaderDialog

        ''' <summary>
        ''' The private constructor stops instances from being created, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shows the Machine &amp; Loader dialog modally over the given owner.
        ''' </summary>
        Public Shared Sub Open(owner As IWin32Window, settings As DashboardSettings)
            ' Disposing the form after ShowDialog returns raises its Disposed event, which also
            ' releases the tooltip wired up in Create.
            Using dlg As Form = Create(settings)
                dlg.ShowDialog(owner)
            End Using
        End Sub

        ''' <summary>
        ''' Builds the dialog as a form without showing it.
        ''' </summary>
        Public Shared Function Create(settings As DashboardSettings) As Form
            ' A caller that uses Create directly instead of Open owns the returned form and must
            ' dispose it, or the tooltip is never released.
            Dim host As New Form
            ZenvinorUiTheme.ApplyDialogBase(host, "Machine & Loader", 880, 560)

            ' -------------------------------------------------------------------------------------------------
            ' Header
            ' -------------------------------------------------------------------------------------------------
            Dim root As TableLayoutPanel = DialogLayout.CreateTable()
            Dim tips As New ToolTip()
            ' The tooltip belongs to no container, so it goes with the dialog.
            AddHandler host.Disposed, Sub() tips.Dispose()

            ' -------------------------------------------------------------------------------------------------
            ' This computer (identity and the loader script's path)
            ' -------------------------------------------------------------------------------------------------
            DialogLayout.AddSection(root, "This computer")

            ' A blank or whitespace-only company name shows the prompt text in the warning color;
            ' otherwise the trimmed name is shown. With UseMnemonic off, an ampersand in the name
            ' stays literal instead of becoming an access-key underline.
            Dim companyValue As New Label() With {
                .Text = If(String.IsNullOrWhiteSpace(settings.CompanyName), "not set (Settings... > Company name)", settings.CompanyName.Trim()),
                .AutoSize = True,
                .UseMnemonic = False,
                .ForeColor = If(String.IsNullOrWhiteSpace(settings.CompanyName), ZenvinorUiTheme.WarningColor, ZenvinorUiTheme.TextColor)
            }
            DialogLayout.AddField(root, "Company", companyValue, Nothing)

            DialogLayout.AddField(root, "Windows user", New Label() With {
                .Text = MachineInfo.GetWindowsUser(),
                .AutoSize = True,
                .UseMnemonic = False,
                .ForeColor = ZenvinorUiTheme.TextColor
            }, Nothing)
            DialogLayout.AddField(root, "Computer", New Label() With {
                .Text = Environment.MachineName,
                .AutoSize = True,
                .UseMnemonic = False,
                .ForeColor = ZenvinorUiTheme.TextColor
            }, Nothing)

            ' A read-only text box is used instead of a label, so the user can still select and
            ' copy the ID by hand.
            Dim machineIdBox As New TextBox() With {
                .Text = MachineInfo.GetMachineId(),
                .ReadOnly = True,
                .Font = New Font("Consolas", 9.0F)
            }
            ZenvinorUiTheme.StyleInput(machineIdBox)
            Dim copyIdBtn As Button = ZenvinorUiTheme.CreateButton("Copy", False)
            ' Copy puts the lines from GetInfoLines on the clipboard, joined with newlines. That
            ' is more than this box shows, and its tooltip says the lines also include the
            ' Dashboard version.
            AddHandler copyIdBtn.Click, Sub(sender, e) CopyText(host, String.Join(Environment.NewLine, MachineInfo.GetInfoLines(settings)), "Company, user, computer and Machine ID copied.")
            DialogLayout.AddField(root, "Machine ID", machineIdBox, copyIdBtn)
            ' When LicenseMailTo is blank, the hint names a fixed default recipient instead of the
            ' setting.
            DialogLayout.AddHint(root, "ZenviNor needs this for a license bound to this computer (ZenviNor programs and paid EPLAN modules). Send by mail opens a new mail to " & If(String.IsNullOrWhiteSpace(settings.LicenseMailTo), "info@vendor.example", settings.LicenseMailTo) & " (CC sales@vendor.example) in your own mail program; nothing is sent until you click Send there.", 52)

            ' -------------------------------------------------------------------------------------------------
            ' Licensed loader
            ' -------------------------------------------------------------------------------------------------
            DialogLayout.AddSection(root, "ZenviNor Licensed Loader for EPLAN")

            Dim loaderPath As String = MachineInfo.GetLoaderPath()
            ' The loaderPresent flag decides the box text, whether the version is read, and
            ' whether both the Copy path and Open Loader folder buttons are enabled.
            Dim loaderPresent As Boolean = File.Exists(loaderPath)
            ' A missing file gives an empty version, so the field label stays plain "Script"; a
            ' version of "1.2" gives "Script (1.2)".
            Dim loaderVersion As String = If(loaderPresent, MachineInfo.ReadLoaderVersion(loaderPath), String.Empty)
            Dim loaderBox As New TextBox() With {
                .Text = If(loaderPresent, loaderPath, "Not found next to the Dashboard: " & loaderPath),
                .ReadOnly = True
            }
            ZenvinorUiTheme.StyleInput(loaderBox)
            Dim copyLoaderBtn As Button = ZenvinorUiTheme.CreateButton("Copy path", False)
            copyLoaderBtn.Enabled = loaderPresent
            ' The handler copies the raw path, not the box text, which can carry the "Not found"
            ' prefix. The button is disabled in that case anyway.
            AddHandler copyLoaderBtn.Click, Sub(sender, e) CopyText(host, loaderPath, "Path copied. In EPLAN: Utilities > Scripts > Load, paste it (Ctrl+V).")
            DialogLayout.AddField(root, "Script" & If(loaderVersion.Length > 0, " (" & loaderVersion & ")", String.Empty), loaderBox, copyLoaderBtn)
            DialogLayout.AddHint(root, "Load it once per EPLAN version: in EPLAN Utilities > Scripts > Load, paste the path (Ctrl+V) and open it. The ribbon tab ZenviNor Tools appears; from then on the Loader loads your Dashboard scripts and licensed modules at every EPLAN start. It is updated with the Dashboard, at the same path.", 70)

            ' -------------------------------------------------------------------------------------------------
            ' Footer
            ' -------------------------------------------------------------------------------------------------
            host.Controls.Add(root)

            Dim closeBtn As Button = ZenvinorUiTheme.CreateButton("Close", False)
            ' With DialogResult set to Cancel, a click closes the modal dialog without any
            ' handler, and setting it as CancelButton below maps Escape to it too.
            closeBtn.DialogResult = DialogResult.Cancel
            Dim sendBtn As Button = ZenvinorUiTheme.CreateButton("Send by mail...", True)
            AddHandler sendBtn.Click, Sub(sender, e) SendMail(host, settings)
            Dim openFolderBtn As Button = ZenvinorUiTheme.CreateButton("Open Loader folder", False)
            openFolderBtn.Enabled = loaderPresent
            AddHandler openFolderBtn.Click, Sub(sender, e) OpenFolder(loaderPath)
            host.Controls.Add(ZenvinorUiTheme.CreateFooter(New Button() {closeBtn, sendBtn, openFolderBtn}))
            host.CancelButton = closeBtn

            ' Clearing the selection in both read-only boxes keeps their whole text from showing
            ' as highlighted when the dialog opens, and focus then starts on Close instead of a
            ' box.
            AddHandler host.Shown, Sub(sender, e)
                                       machineIdBox.Select(0, 0)
                                       loaderBox.Select(0, 0)
                                       closeBtn.Focus()
                                   End Sub

            tips.SetToolTip(sendBtn, "Open a new mail with company, user, computer and Machine ID in your mail program")
            tips.SetToolTip(copyIdBtn, "Copy company, user, computer, Machine ID and Dashboard version")
            ' The tooltip shows the full path, even when the box is too narrow to show all of it.
            tips.SetToolTip(loaderBox, loaderPath)

            Return host
        End Function

        Private Shared Sub CopyText(owner As IWin32Window, text As String, confirmation As String)
            Try
                ' The confirmation appears only after SetText has succeeded. Any clipboard
                ' exception, for example the clipboard being held by another process, is turned
                ' into a warning box instead.
                Clipboard.SetText(text)
                MessageBox.Show(owner, confirmation, "Machine & Loader", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(owner, "Could not copy to the clipboard: " & ex.Message, "Machine & Loader", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        Private Shared Sub SendMail(owner As IWin32Window, settings As DashboardSettings)
            Try
                ' With UseShellExecute set, the shell passes the URI from BuildMailUri to the
                ' registered handler. Without it, Process.Start would try to run the URI as an
                ' executable file.
                Process.Start(New ProcessStartInfo(MachineInfo.BuildMailUri(settings)) With {
                    .UseShellExecute = True
                })
            Catch ex As Exception
                ' If the mail program cannot be opened, the info still goes to the clipboard. A
                ' clipboard failure here changes the message below but does not stop it.
                Dim copied As Boolean = True
                ' A second, inner Try keeps a clipboard failure from skipping the message. The
                ' copied flag only chooses which wording the message uses.
                Try
                    Clipboard.SetText(String.Join(Environment.NewLine, MachineInfo.GetInfoLines(settings)))
                Catch
                    copied = False
                End Try
                MessageBox.Show(owner,
                    "No mail program could be opened (" & ex.Message & ")." &
                    Environment.NewLine & Environment.NewLine &
                    If(copied, "The machine info is on the clipboard: paste it in a mail to ",
                       "The machine info could not be copied either: use Copy, then paste it in a mail to ") &
                    settings.LicenseMailTo & ".",
                    "Machine & Loader", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Sub

        Private Shared Sub OpenFolder(loaderPath As String)
            Try
                ' The /select switch opens Explorer with the file highlighted in its folder, and
                ' the quotes keep a path with spaces as a single argument. Any failure to start
                ' Explorer is ignored, and the user is shown nothing.
                Process.Start("explorer.exe", "/select,""" & loaderPath & """")
            Catch
            End Try
        End Sub

    End Class
End Namespace
