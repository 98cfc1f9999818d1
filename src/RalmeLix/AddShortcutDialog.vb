' Builds and runs a modal form in code for creating a shortcut file, then hands the work to
' helpers that validate the input and write it. Open wires lambdas to its controls so that they
' share a few local flags. These keep the suggested name in step with the target and switch
' controls on or off by the selected kind. When Add is pressed, TryCreate checks the target, picks
' or creates the group folder and calls ShortcutFiles to write a .url, copy a .lnk or create a new
' .lnk. SuggestName supplies the default name in both steps.
Imports System.IO
Imports System.Windows.Forms

Namespace RalmeLix
''' <summary>
''' Modal dialog for creating shortcuts: either straight in the shortcuts folder's main
''' folder or inside a new or existing group folder. Creates .lnk files for
''' programs/files/folders and .url files for web links.
''' </summary>
Public NotInheritable Class AddShortcutDialog
    ''' <summary>
    ''' Used both as the visible first group entry and as the marker TryCreate compares against, so
    ''' a typed group with exactly this text (case-sensitive) maps to the root folder rather than a
    ''' subfolder.
    ''' </summary>
    Private Const MainGroupText As String = "My shortcuts (main folder)"

    ''' <summary>
    ''' Private constructor: the class is only used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shows the dialog and creates the shortcut. Returns the full path to the created
    ''' file, or an empty string when the dialog was cancelled.
    ''' </summary>
    Public Shared Function Open(owner As IWin32Window, rootFolder As String,
                                groupFolder As String, kind As ShortcutKind) As String
        ' Captured by the Add handler; it is set only by a successful TryCreate, and the handler
        ' closes the form only then.
        Dim created As String = String.Empty

        Using dialog As New Form()
            ZenvinorUiTheme.ApplyDialogBase(dialog, "Add shortcut", 700, 370)

            Dim layout As TableLayoutPanel = DialogLayout.CreateTable()

            Dim kindBox As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
            kindBox.Items.AddRange(New Object() {"Program or file", "Folder", "Web link"})
            Dim targetBox As New TextBox()
            Dim browseTarget As Button = ZenvinorUiTheme.CreateButton("Browse...", False)
            Dim argumentsBox As New TextBox() With {.MaxLength = 1024}
            Dim nameBox As New TextBox()
            ' DropDown style (not DropDownList) lets the user type a group name that is not in the
            ' list, which TryCreate then creates as a subfolder.
            Dim groupBox As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
            groupBox.Items.Add(MainGroupText)
            ' Lists only the root's direct subfolders, sorted case-insensitively and skipping
            ' hidden ones; an exception here (for example a missing root) leaves Open before the
            ' form is shown.
            For Each folder As String In Directory.GetDirectories(rootFolder).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase)
                If (File.GetAttributes(folder) And FileAttributes.Hidden) = 0 Then
                    groupBox.Items.Add(Path.GetFileName(folder))
                End If
            Next
            ' Trailing backslashes are trimmed so that "C:\Links\" and "C:\Links" both count as
            ' the root and select the main-folder entry.
            If String.Equals(groupFolder.TrimEnd("\"c), rootFolder.TrimEnd("\"c),
                             StringComparison.OrdinalIgnoreCase) Then
                groupBox.Text = MainGroupText
            Else
                groupBox.Text = Path.GetFileName(groupFolder)
            End If

            Dim controls As Control() = {kindBox, targetBox, argumentsBox, nameBox, groupBox}
            For Each control As Control In controls
                ZenvinorUiTheme.StyleInput(control)
            Next

            DialogLayout.AddSection(layout, "Shortcut")
            DialogLayout.AddField(layout, "Type", kindBox, Nothing)
            DialogLayout.AddField(layout, "Target", targetBox, browseTarget)
            DialogLayout.AddField(layout, "Arguments", argumentsBox, Nothing)
            DialogLayout.AddField(layout, "Name", nameBox, Nothing)
            DialogLayout.AddField(layout, "Group", groupBox, Nothing)
            DialogLayout.AddHint(
                layout,
                "Type a new group name to create that group (a subfolder). " &
                "The shortcut is stored as a .lnk or .url file in " & rootFolder &
                ", so you can also put files there yourself.",
                48)
            dialog.Controls.Add(layout)

            ' Name auto-suggest tracks the target until the user edits the name.
            Dim nameEdited As Boolean = False
            ' Set around programmatic name updates so the TextChanged handler below does not
            ' mistake a suggestion for a user edit.
            Dim suppressNameSync As Boolean = False
            Dim selectedKind As Func(Of ShortcutKind) =
                Function() DirectCast(kindBox.SelectedIndex, ShortcutKind)

            ' Clearing the name resets nameEdited to False, so suggestions from the target start
            ' again.
            AddHandler nameBox.TextChanged,
                Sub() If Not suppressNameSync Then nameEdited = nameBox.Text.Length > 0

            AddHandler targetBox.TextChanged,
                Sub()
                    If Not nameEdited Then
                        suppressNameSync = True
                        ' For example, a target of C:\Tools\app.exe fills the name with "app", and
                        ' a later change to the target overwrites it until the user types a name.
                        nameBox.Text = SuggestName(targetBox.Text.Trim(), selectedKind())
                        suppressNameSync = False
                    End If
                End Sub

            ' The web-link prefill marks the target as an editable https:// template;
            ' the Browse helper only applies to files and folders.
            AddHandler kindBox.SelectedIndexChanged,
                Sub()
                    ' Changing the kind does not refresh the suggested name; only a target edit
                    ' does.
                    browseTarget.Enabled = Not (selectedKind() = ShortcutKind.WebLink)
                    argumentsBox.Enabled = (selectedKind() = ShortcutKind.FileOrProgram)
                    If selectedKind() = ShortcutKind.WebLink AndAlso targetBox.Text.Length = 0 Then
                        targetBox.Text = "https://"
                    End If
                    ' The template is removed only while still untouched, so a real address typed
                    ' before switching kinds is kept.
                    If selectedKind() <> ShortcutKind.WebLink AndAlso targetBox.Text = "https://" Then
                        targetBox.Clear()
                    End If
                End Sub

            AddHandler browseTarget.Click,
                Sub()
                    If selectedKind() = ShortcutKind.Folder Then
                        Using folderDialog As New FolderBrowserDialog()
                            folderDialog.Description = "Folder for the shortcut"
                            If Directory.Exists(targetBox.Text) Then
                                folderDialog.SelectedPath = targetBox.Text
                            End If
                            If folderDialog.ShowDialog(dialog) = DialogResult.OK Then
                                targetBox.Text = folderDialog.SelectedPath
                            End If
                        End Using
                    Else
                        Using fileDialog As New OpenFileDialog()
                            fileDialog.Title = "Program or file for the shortcut"
                            fileDialog.Filter = "Programs (*.exe;*.bat;*.cmd;*.lnk)|" &
                                                "*.exe;*.bat;*.cmd;*.lnk|All files (*.*)|*.*"
                            ' A chosen .lnk stays a .lnk, so it is copied with its stored arguments.
                            fileDialog.DereferenceLinks = False
                            If fileDialog.ShowDialog(dialog) = DialogResult.OK Then
                                targetBox.Text = fileDialog.FileName
                            End If
                        End Using
                    End If
                End Sub

            Dim cancel As Button = ZenvinorUiTheme.CreateButton("Cancel", False)
            cancel.DialogResult = DialogResult.Cancel
            Dim createButton As Button = ZenvinorUiTheme.CreateButton("Add", True)
            AddHandler createButton.Click,
                Sub()
                    Dim errorText As String = String.Empty
                    ' Arguments are passed only while their box is enabled, i.e. for
                    ' FileOrProgram, so text left over from another kind is ignored.
                    created = TryCreate(rootFolder, selectedKind(), targetBox.Text.Trim(),
                                        If(argumentsBox.Enabled, argumentsBox.Text.Trim(),
                                           String.Empty),
                                        nameBox.Text.Trim(), groupBox.Text.Trim(), errorText)
                    ' On failure the form stays open with the user's input intact, so they can
                    ' correct it and press Add again.
                    If created.Length = 0 Then
                        MessageBox.Show(dialog, errorText, "Add shortcut",
                                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        dialog.DialogResult = DialogResult.OK
                    End If
                End Sub

            Dim tips As New ToolTip()
            ' The tooltip belongs to no container, so it goes with the dialog.
            AddHandler dialog.Disposed, Sub() tips.Dispose()
            tips.SetToolTip(browseTarget, "Choose the program, file or folder")
            tips.SetToolTip(
                argumentsBox,
                "Optional command-line arguments for the program, e.g. /Variant:""Electric P8"" " &
                "or ""C:\Projects\Example.elk"". Put paths with spaces between quotes. " &
                "A chosen .lnk keeps its own arguments unless you enter new ones here.")
            tips.SetToolTip(createButton, "Create the shortcut (Enter)")

            dialog.Controls.Add(ZenvinorUiTheme.CreateFooter(cancel, createButton))
            ' Enter triggers Add and Esc triggers Cancel through these properties.
            dialog.AcceptButton = createButton
            dialog.CancelButton = cancel

            ' Must come after the handlers are attached: SelectedIndex starts at -1, so this
            ' assignment fires SelectedIndexChanged and sets the initial Browse and Arguments
            ' states and the web-link template.
            kindBox.SelectedIndex = CInt(kind)
            dialog.ActiveControl = targetBox
            ' Any result other than OK, including closing via the title bar, returns an empty
            ' string.
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return String.Empty
        End Using

        Return created
    End Function

    ''' <summary>
    ''' Returns the created file path, or an empty string with errorText set; no file or folder is
    ''' written unless the kind-specific check passes.
    ''' </summary>
    Private Shared Function TryCreate(rootFolder As String, kind As ShortcutKind,
                                      target As String, arguments As String,
                                      name As String, groupText As String,
                                      ByRef errorText As String) As String
        ' Validate the target for the chosen kind before anything is created.
        Select Case kind
            Case ShortcutKind.WebLink
                If target.Length = 0 OrElse target = "https://" Then
                    errorText = "Enter the web address, e.g. https://www.eplan.com."
                    Return String.Empty
                End If
                If Not target.Contains("://") AndAlso
                   Not target.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) Then
                    target = "https://" & target
                End If
                Dim validUri As Uri = Nothing
                If Not Uri.TryCreate(target, UriKind.Absolute, validUri) Then
                    errorText = "This is not a valid web address: " & target
                    Return String.Empty
                End If
            Case ShortcutKind.Folder
                If Not Directory.Exists(target) Then
                    errorText = "The folder does not exist: " & target
                    Return String.Empty
                End If
            ' Covers FileOrProgram; an empty target reaches here too and is reported as "(empty)".
            Case Else
                If Not File.Exists(target) Then
                    errorText = "The file does not exist: " &
                                If(target.Length > 0, target, "(empty)") & Environment.NewLine &
                                "Use Browse... to choose it."
                    Return String.Empty
                End If
        End Select

        ' The suggestion can itself be empty, e.g. a folder target of "C:\" trims to "C:", for
        ' which GetFileName returns an empty string.
        If name.Length = 0 Then name = SuggestName(target, kind)

        ' Any other group text is passed through ShortcutFiles.SafeFileName before it is combined
        ' with the root path.
        Dim containerFolder As String =
            If(groupText.Length = 0 OrElse groupText = MainGroupText,
               rootFolder, Path.Combine(rootFolder, ShortcutFiles.SafeFileName(groupText)))
        Try
            ' CreateDirectory does nothing if the folder already exists and creates a newly typed
            ' group otherwise.
            Directory.CreateDirectory(containerFolder)
            If kind = ShortcutKind.WebLink Then Return ShortcutFiles.CreateWebLink(containerFolder, name, target)
            If target.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) Then
                ' Reuse the existing link: copy it into the group with a unique name
                ' so any arguments configured on it are preserved. A typed argument
                ' replaces the arguments stored on the copied link.
                Dim copy As String = ShortcutFiles.UniquePath(containerFolder, name, ".lnk")
                ' File.Copy without overwrite throws if the destination exists; like any other
                ' failure in this block, that becomes the error message below.
                File.Copy(target, copy)
                ' Only a non-empty typed argument touches the copied link; otherwise the arguments
                ' stored on the source link remain.
                If arguments.Length > 0 Then ShortcutFiles.SetLinkArguments(copy, arguments)
                Return copy
            End If
            Return ShortcutFiles.CreateLink(containerFolder, name, target, arguments)
        Catch ex As Exception
            errorText = "The shortcut could not be created in " & containerFolder & ":" &
                        Environment.NewLine & ex.Message
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Suggests a shortcut name: the host for web links, the folder name for folders
    ''' and the file name (without extension) for everything else.
    ''' </summary>
    Public Shared Function SuggestName(target As String, kind As ShortcutKind) As String
        ' Null, empty or whitespace input gives an empty name, which leaves the name box blank.
        If String.IsNullOrWhiteSpace(target) Then Return String.Empty

        Try
            If kind = ShortcutKind.WebLink Then
                Dim parsed As Uri = Nothing
                If Not Uri.TryCreate(If(target.Contains("://"), target, "https://" & target),
                                     UriKind.Absolute, parsed) OrElse parsed.Host.Length = 0 Then
                    Return String.Empty
                End If
                Dim host As String = parsed.Host
                If host.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then
                    host = host.Substring(4)
                End If
                Return host
            End If
            If kind = ShortcutKind.Folder Then
                ' Trailing backslashes are trimmed first, so "D:\Data\Reports\" yields "Reports"
                ' instead of an empty string.
                Return Path.GetFileName(target.TrimEnd("\"c))
            End If
            Return Path.GetFileNameWithoutExtension(target)
        Catch
            Return String.Empty
        End Try
    End Function
End Class
End Namespace
