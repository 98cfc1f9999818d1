' Builds and shows a modal settings dialog for the Dashboard, then turns the user's edits into a
' new settings object. Open fills text boxes, check boxes and a combo box from the current
' settings and from the live state of the autostart entry and the Start menu and desktop links,
' and lays them out in themed sections. The Save handler checks the input and applies the
' autostart and link changes at once. It then copies the edits into a clone, which Open returns
' only after Save succeeds. BrowseFolder is shared by the Browse and Add buttons to replace one
' folder path or to append one to a semicolon-separated list.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text


Namespace RalmeLix

''' <summary>Settings dialog in the Dashboard's visual style.</summary>
Public NotInheritable Class SettingsDialog
    ''' <summary>
    ''' The private constructor means the class is never instantiated; Open is the only entry point.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Shows the dialog. Returns the settings the Dashboard must reload and apply on success, otherwise nothing.</summary>
    Public Shared Function Open(owner As IWin32Window, current As DashboardSettings) As DashboardSettings
        ' Stays Nothing unless Save passes every check, so closing with Cancel, Esc or the
        ' window's close button returns Nothing.
        Dim changed As DashboardSettings = Nothing
        Using dialog As New Form
            ZenvinorUiTheme.ApplyDialogBase(dialog, "Dashboard settings", 820, 928)

            Dim table As TableLayoutPanel = DialogLayout.CreateTable()

            ' --- text inputs (ZenviNor input style) ---
            Dim shortcutsBox As New TextBox With {.Text = current.ShortcutsFolder}
            Dim programsBox As New TextBox With {.Text = current.ProgramFolders}
            Dim eplanBox As New TextBox With {.Text = current.EplanFolders}
            Dim installBox As New TextBox With {.Text = current.InstallFolder}
            Dim companyBox As New TextBox With {.Text = current.CompanyName, .MaxLength = 120}
            Dim licenseMailBox As New TextBox With {.Text = current.LicenseMailTo, .MaxLength = 200}
            For Each textBox In {shortcutsBox, programsBox, eplanBox, installBox, companyBox, licenseMailBox}
                ZenvinorUiTheme.StyleInput(textBox)
            Next

            ' --- checkboxes (ZenviNor checkbox style) ---
            Dim programsCheck = DialogLayout.CreateCheckBox("Show the ZenviNor programs", current.ShowPrograms)
            Dim eplanCheck = DialogLayout.CreateCheckBox("Show the EPLAN versions", current.ShowEplan)
            Dim topmostCheck = DialogLayout.CreateCheckBox("Always on top", current.AlwaysOnTop)
            Dim launchClickBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            launchClickBox.Items.AddRange({"Double-click (a single click selects the tile)", "Single click"})
            ' Index 1 means single click and index 0 means double-click; the Save handler reads
            ' the same mapping back.
            launchClickBox.SelectedIndex = If(current.SingleClickStart, 1, 0)
            ZenvinorUiTheme.StyleInput(launchClickBox)

            ' --- start with Windows ---
            Dim startWithWindowsCheck = DialogLayout.CreateCheckBox("Start with Windows (this user)", DashboardSettings.StartWithWindows)
            Dim startMenuCheck = DialogLayout.CreateCheckBox("Start menu: Start > ZenviNor > RalmeLix (this user)", File.Exists(AppShortcuts.GetStartMenuLink()))
            Dim desktopCheck = DialogLayout.CreateCheckBox("Desktop icon (this user)", File.Exists(AppShortcuts.GetDesktopLink()))
            ' Worked out once from the install folder as it was when the dialog opened; editing
            ' the install box does not change where the links and autostart point until the dialog
            ' is opened again.
            Dim targetExe As String = AppShortcuts.GetTargetExe(current.GetInstallFolder(), Application.ExecutablePath)

            ' --- sections (grey header + input style fields + hints) ---
            Dim shortcutsBrowse = ZenvinorUiTheme.CreateButton("Browse...")
            ' False replaces the box text with the chosen folder; the program and EPLAN buttons
            ' pass True so that a folder is appended to their semicolon-separated lists.
            AddHandler shortcutsBrowse.Click, Sub() BrowseFolder(dialog, shortcutsBox, False, "Folder where your shortcuts are stored; every subfolder becomes a group.")

            Dim programsAdd = ZenvinorUiTheme.CreateButton("Add folder...")
            AddHandler programsAdd.Click, Sub() BrowseFolder(dialog, programsBox, True, "Folder with one subfolder per ZenviNor program (e.g. Scripts\3 Paid exe).")
            Dim eplanAdd = ZenvinorUiTheme.CreateButton("Add folder...")
            AddHandler eplanAdd.Click, Sub() BrowseFolder(dialog, eplanBox, True, "EPLAN installation folder (e.g. C:\Program Files\EPLAN).")

            Dim installBrowse = ZenvinorUiTheme.CreateButton("Browse...")
            AddHandler installBrowse.Click, Sub() BrowseFolder(dialog, installBox, False, "Folder where ZenviNor program packages (.zip) are installed; every program gets its own subfolder.")

            DialogLayout.AddSection(table, "Your shortcuts")
            DialogLayout.AddField(table, "Shortcuts folder", shortcutsBox, shortcutsBrowse)
            DialogLayout.AddHint(table, "Files and links in this folder form ""My shortcuts""; every subfolder is a group (""01 Tools"" is shown as ""Tools"", the number sets the order). A folder in Synology Drive gives every PC the same links.", 48)

            DialogLayout.AddSection(table, "Found automatically")
            DialogLayout.AddField(table, "ZenviNor programs", programsBox, programsAdd)
            DialogLayout.AddField(table, String.Empty, programsCheck)
            DialogLayout.AddHint(table, "Per program folder the highest Releases\<version>\*.exe; without releases the newest build in bin\ (amber). Several folders: separate with ;", 34)
            DialogLayout.AddField(table, "EPLAN folders", eplanBox, eplanAdd)
            DialogLayout.AddField(table, String.Empty, eplanCheck)

            DialogLayout.AddSection(table, "Installed programs")
            DialogLayout.AddField(table, "Install folder", installBox, installBrowse)
            DialogLayout.AddHint(table, "Empty = " & PackageInstaller.DefaultInstallFolder() & " (for you only, no administrator rights). A folder in C:\Program Files makes Windows ask for administrator rights at each install.", 34)

            DialogLayout.AddSection(table, "Window")
            DialogLayout.AddField(table, "Company name", companyBox)
            DialogLayout.AddField(table, "License requests to", licenseMailBox)
            DialogLayout.AddField(table, "Start a tile with", launchClickBox)
            DialogLayout.AddField(table, String.Empty, topmostCheck)

            DialogLayout.AddSection(table, "Start the Dashboard")
            DialogLayout.AddField(table, "Shortcuts", startMenuCheck)
            DialogLayout.AddField(table, String.Empty, desktopCheck)
            DialogLayout.AddField(table, String.Empty, startWithWindowsCheck)
            ' The warning is added only when the target is the running executable itself and that
            ' executable is not an installed copy; otherwise the hint ends with a period.
            DialogLayout.AddHint(table, "The shortcuts start " & targetExe &
                If(String.Equals(targetExe, Application.ExecutablePath, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not AppShortcuts.IsInstalledCopy(current.GetInstallFolder(), targetExe),
                   " (not installed: install the Dashboard zip so they keep working after an update).", "."), 34)

            dialog.Controls.Add(table)

            Dim cancelButton = ZenvinorUiTheme.CreateButton("Cancel")
            cancelButton.DialogResult = DialogResult.Cancel
            Dim saveButton = ZenvinorUiTheme.CreateButton("Save", True)
            ' Each failed check returns without setting DialogResult, so the dialog stays open
            ' with the user's edits intact.
            AddHandler saveButton.Click,
                Sub()
                    If licenseMailBox.Text.Trim().Length > 0 AndAlso
                       Not Text.RegularExpressions.Regex.IsMatch(licenseMailBox.Text.Trim(), "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$") Then
                        MessageBox.Show(dialog, "'License requests to' must be one mail address, e.g. licenses@vendor.example. Leave it empty for the default.",
                                        "Dashboard settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    ' Checks the untrimmed text, so a tab or line break anywhere in the name is
                    ' rejected.
                    If companyBox.Text.Any(AddressOf Char.IsControl) Then
                        MessageBox.Show(dialog, "The company name cannot contain control characters.",
                                        "Dashboard settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    ' Environment variables are expanded only for the existence check and for
                    ' creating the folder. The value stored later is the trimmed text as typed, so
                    ' "%USERPROFILE%\Links" is checked as expanded but saved unexpanded.
                    Dim shortcuts As String = Environment.ExpandEnvironmentVariables(shortcutsBox.Text.Trim())
                    If shortcuts.Length > 0 AndAlso Not Directory.Exists(shortcuts) Then
                        If MessageBox.Show(dialog, "The shortcuts folder does not exist:" & Environment.NewLine & shortcuts & Environment.NewLine & Environment.NewLine & "Create it now?",
                                           "Dashboard settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                            Return
                        End If
                        ' If the folder cannot be created, the dialog stays open and nothing has
                        ' been applied yet.
                        Try
                            Directory.CreateDirectory(shortcuts)
                        Catch ex As Exception
                            MessageBox.Show(dialog, "The folder could not be created: " & ex.Message, "Dashboard settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End Try
                    End If

                    ' Applied before the settings are saved. A failure only warns and then falls
                    ' through, so the rest of the save still goes ahead.
                    Try
                        If DashboardSettings.StartWithWindows <> startWithWindowsCheck.Checked Then
                            DashboardSettings.SetStartWithWindows(startWithWindowsCheck.Checked, targetExe)
                        End If
                    Catch ex As Exception
                        MessageBox.Show(dialog, "Start with Windows could not be changed: " & ex.Message, "Dashboard settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try

                    ' Start menu / desktop shortcut
                    Dim shortcutsChanged As Boolean = False
                    ' Only a mismatch between the link's existence and the check box calls
                    ' SetLink. If the Start menu change throws, the desktop link is not tried, and
                    ' shortcutsChanged stays False unless an earlier call had already succeeded.
                    Try
                        If File.Exists(AppShortcuts.GetStartMenuLink()) <> startMenuCheck.Checked Then
                            AppShortcuts.SetLink(AppShortcuts.GetStartMenuLink(), startMenuCheck.Checked, targetExe)
                            shortcutsChanged = True
                        End If
                        If File.Exists(AppShortcuts.GetDesktopLink()) <> desktopCheck.Checked Then
                            AppShortcuts.SetLink(AppShortcuts.GetDesktopLink(), desktopCheck.Checked, targetExe)
                            shortcutsChanged = True
                        End If
                    Catch ex As Exception
                        MessageBox.Show(dialog, "The Start menu or desktop shortcut could not be changed: " & ex.Message,
                                        "Dashboard settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try

                    ' Working on a clone leaves the caller's object unchanged, and the fields this
                    ' dialog does not edit carry over as they were.
                    changed = current.Clone()
                    ' The flag is only ever set here, never cleared, so removing links still marks
                    ' the shortcuts as created.
                    If shortcutsChanged Then changed.AppShortcutsCreated = True
                    changed.ShortcutsFolder = shortcutsBox.Text.Trim()
                    changed.ProgramFolders = programsBox.Text.Trim()
                    changed.EplanFolders = eplanBox.Text.Trim()
                    changed.InstallFolder = installBox.Text.Trim()
                    changed.CompanyName = companyBox.Text.Trim()
                    ' An empty box is stored as the default address and not as an empty string.
                    changed.LicenseMailTo = If(licenseMailBox.Text.Trim().Length > 0, licenseMailBox.Text.Trim(), "licenses@vendor.example")
                    changed.ShowPrograms = programsCheck.Checked
                    changed.ShowEplan = eplanCheck.Checked
                    changed.AlwaysOnTop = topmostCheck.Checked
                    changed.SingleClickStart = (launchClickBox.SelectedIndex = 1)
                    ' Setting DialogResult closes the modal dialog; changed is already filled in
                    ' when Open resumes.
                    dialog.DialogResult = DialogResult.OK
                End Sub

            ' --- tooltips (dark style like ZenviNor) ---
            Dim toolTip As New ToolTip()
            ' The tooltip belongs to no container, so it goes with the dialog.
            AddHandler dialog.Disposed, Sub() toolTip.Dispose()
            ' These tooltips show the full link paths that the check boxes create or delete.
            toolTip.SetToolTip(startMenuCheck, AppShortcuts.GetStartMenuLink())
            toolTip.SetToolTip(desktopCheck, AppShortcuts.GetDesktopLink())
            toolTip.SetToolTip(licenseMailBox, "Machine & Loader... > Send by mail sends the machine info (company, user, computer, Machine ID) to this address, with owner@vendor.example in CC. Empty = licenses@vendor.example.")
            toolTip.SetToolTip(companyBox, "Shown as <company name> Dashboard in the window caption and main header. Leave empty to use RalmeLix.")
            toolTip.SetToolTip(launchClickBox, "Double-click: like icons on the Windows desktop, a single click only selects a tile. Single click: one click starts it. Enter always starts the selected tile.")
            toolTip.SetToolTip(shortcutsBrowse, "Choose the shortcuts folder")
            toolTip.SetToolTip(programsAdd, "Add a folder to the list (separated by ;)")
            toolTip.SetToolTip(eplanAdd, "Add a folder to the list (separated by ;)")
            ' Shows the settings file path so the user can see where the Dashboard keeps its
            ' settings.
            toolTip.SetToolTip(saveButton, "Save the settings (" & DashboardSettings.GetSettingsFile() & ")")

            dialog.Controls.Add(ZenvinorUiTheme.CreateFooter(cancelButton, saveButton))
            ' Enter runs the Save handler with all its checks, and Esc closes through the Cancel
            ' button.
            dialog.AcceptButton = saveButton
            dialog.CancelButton = cancelButton
            ' Focus on the first field, cursor at the end of its text (like program-info).
            dialog.ActiveControl = shortcutsBox
            ' Puts the caret after the existing text without selecting it, so typing appends to
            ' the path.
            shortcutsBox.Select(shortcutsBox.TextLength, 0)

            ' Blocks until the dialog closes; the Save and Browse handlers all run during this
            ' call.
            dialog.ShowDialog(owner)
        End Using
        ' Returned after the Using block has disposed the form; changed is a settings object
        ' rather than a control, so it remains usable.
        Return changed
    End Function

    ''' <summary>
    ''' Shows a folder picker and writes the choice into box, either replacing its text or adding to
    ''' its semicolon-separated list.
    ''' </summary>
    Private Shared Sub BrowseFolder(owner As IWin32Window, box As TextBox, append As Boolean, description As String)
        Using folderDialog As New FolderBrowserDialog
            folderDialog.Description = description
            ' The new-folder button is offered only when replacing, not when adding to a list.
            folderDialog.ShowNewFolderButton = Not append
            ' Opens the picker at the first folder already in the box, but only if that folder
            ' exists; otherwise it keeps the picker's own default.
            Dim existing As String = DashboardSettings.SplitFolders(box.Text).FirstOrDefault()
            If existing IsNot Nothing AndAlso Directory.Exists(existing) Then folderDialog.SelectedPath = existing
            If folderDialog.ShowDialog(owner) <> DialogResult.OK Then Return
            ' When the box is empty, even append mode simply sets the chosen path, so no leading
            ' semicolon appears.
            If Not append OrElse box.Text.Trim().Length = 0 Then
                box.Text = folderDialog.SelectedPath
            ElseIf Not DashboardSettings.SplitFolders(box.Text).Contains(folderDialog.SelectedPath, StringComparer.OrdinalIgnoreCase) Then
                box.Text = box.Text.Trim().TrimEnd(";"c) & ";" & folderDialog.SelectedPath
            End If
        End Using
    End Sub

End Class

End Namespace
