Namespace RalmeLix

''' <summary>
''' The ZenviNor dark theme that every window of the Dashboard shares: colours, fonts and the
''' ready-made parts (header, footer, status bar, buttons, section labels, text prompt).
''' ProductLifecycle finds ApplyDialogBase, CreateButton and CreateFooter by name through
''' reflection, so those three keep a single signature each.
''' </summary>
Public NotInheritable Class ZenvinorUiTheme

    Public Shared ReadOnly WindowBackColor As Color = Color.FromArgb(30, 30, 30)
    Public Shared ReadOnly PanelBackColor As Color = Color.FromArgb(40, 40, 42)
    Public Shared ReadOnly ButtonBackColor As Color = Color.FromArgb(55, 55, 60)
    Public Shared ReadOnly BorderLineColor As Color = Color.FromArgb(70, 70, 76)
    Public Shared ReadOnly AccentColor As Color = Color.FromArgb(0, 122, 204)
    Public Shared ReadOnly TextColor As Color = Color.Gainsboro
    Public Shared ReadOnly MutedTextColor As Color = Color.FromArgb(150, 150, 150)
    ''' <summary>Amber: unreleased builds, expired activations and missing targets.</summary>
    Public Shared ReadOnly WarningColor As Color = Color.FromArgb(255, 176, 32)

    Private Sub New()
    End Sub

    ''' <summary>The base look of every window: caption, dark colours and Segoe UI 9.</summary>
    Public Shared Sub ApplyFormBase(ByVal form As Form, ByVal title As String)
        form.Text = title
        form.BackColor = WindowBackColor
        form.ForeColor = TextColor
        form.Font = New Font("Segoe UI", 9)
    End Sub

    ''' <summary>
    ''' A fixed dialog of the given client size, centred on its owner, without minimize and maximize
    ''' boxes and without its own task bar button.
    ''' </summary>
    Public Shared Sub ApplyDialogBase(ByVal form As Form, ByVal title As String, ByVal width As Integer, ByVal height As Integer)
        ApplyFormBase(form, title)
        form.FormBorderStyle = FormBorderStyle.FixedDialog
        form.ClientSize = New Size(width, height)
        form.StartPosition = FormStartPosition.CenterParent
        form.MinimizeBox = False
        form.MaximizeBox = False
        form.ShowInTaskbar = False
    End Sub

    ''' <summary>A flat button; the primary one, the action a dialog is for, in the accent colour.</summary>
    Public Shared Function CreateButton(ByVal text As String, Optional ByVal primary As Boolean = False) As Button
        Dim button As New Button With {
            .Text = text,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(primary, AccentColor, ButtonBackColor),
            .ForeColor = If(primary, Color.White, TextColor),
            .UseVisualStyleBackColor = False,
            .AutoSize = True,
            .MinimumSize = New Size(96, 30),
            .Padding = New Padding(2, 0, 2, 0),
            .Cursor = Cursors.Hand
        }
        button.FlatAppearance.BorderColor = If(primary, AccentColor, BorderLineColor)
        Return button
    End Function

    ''' <summary>
    ''' The button bar at the bottom. The buttons run from the right edge in the given order, so the
    ''' first one (Close, Cancel) is the rightmost.
    ''' </summary>
    Public Shared Function CreateFooter(ByVal ParamArray buttons As Button()) As Control
        Dim footer As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 54,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(12, 11, 12, 11),
            .BackColor = PanelBackColor
        }
        For Each button In buttons
            button.Margin = New Padding(6, 0, 0, 0)
            footer.Controls.Add(button)
        Next
        Return footer
    End Function

    ''' <summary>
    ''' The status bar at the bottom: statusLabel on the left showing text, and a second label on the
    ''' right that the Dashboard fills with the shortcuts folder.
    ''' </summary>
    Public Shared Function CreateStatusBar(ByVal statusLabel As Label, ByVal text As String) As Control
        Dim bar As New Panel With {.Dock = DockStyle.Bottom, .Height = 26, .BackColor = PanelBackColor, .Padding = New Padding(18, 0, 18, 0)}
        statusLabel.Text = text
        statusLabel.Dock = DockStyle.Fill
        statusLabel.TextAlign = ContentAlignment.MiddleLeft
        statusLabel.AutoEllipsis = True
        statusLabel.UseMnemonic = False
        statusLabel.ForeColor = TextColor
        Dim folderLabel As New Label With {
            .Dock = DockStyle.Right,
            .Width = 460,
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoEllipsis = True,
            .UseMnemonic = False,
            .ForeColor = MutedTextColor
        }
        ' The Fill label goes in first, so the right-docked label takes its edge and the status
        ' text the rest.
        bar.Controls.Add(statusLabel)
        bar.Controls.Add(folderLabel)
        Return bar
    End Function

    ''' <summary>
    ''' The header at the top: the title label first, then the hint label with exactly the given text,
    ''' then the ZenviNor brand mark (Tag "ZenvinorBrandMark"). The caller places title and brand.
    ''' </summary>
    Public Shared Function CreateHeader(ByVal title As String, ByVal hint As String, Optional ByVal rightControl As Control = Nothing) As Control
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 84, .BackColor = PanelBackColor}
        Dim titleLabel As New Label With {
            .Text = title,
            .AutoSize = True,
            .Location = New Point(18, 12),
            .Font = New Font("Segoe UI Semibold", 15),
            .ForeColor = Color.White
        }
        Dim hintLabel As New Label With {
            .Text = hint,
            .Dock = DockStyle.Bottom,
            .Height = 30,
            .Padding = New Padding(18, 0, 18, 8),
            .AutoEllipsis = True,
            .UseMnemonic = False,
            .ForeColor = MutedTextColor
        }
        Dim brandLabel As New Label With {
            .Text = "ZenviNor",
            .Tag = "ZenvinorBrandMark",
            .AutoSize = True,
            .Top = 20,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = AccentColor
        }
        header.Controls.Add(titleLabel)
        header.Controls.Add(hintLabel)
        header.Controls.Add(brandLabel)
        If rightControl IsNot Nothing Then
            rightControl.Dock = DockStyle.Right
            header.Controls.Add(rightControl)
        End If
        Return header
    End Function

    ''' <summary>A grey section heading, as the dialogs use it.</summary>
    Public Shared Function CreateSectionLabel(ByVal text As String) As Label
        Dim label As New Label With {.Text = text, .AutoSize = False, .Height = 28, .TextAlign = ContentAlignment.BottomLeft}
        ApplySectionStyle(label)
        Return label
    End Function

    ''' <summary>The section look: font and colours only, so the caller's size, padding and alignment stay.</summary>
    Public Shared Sub ApplySectionStyle(ByVal label As Label)
        label.Font = New Font("Segoe UI Semibold", 9.75F)
        label.ForeColor = MutedTextColor
        label.BackColor = Color.Transparent
    End Sub

    ''' <summary>A muted hint that fills its cell and ends in an ellipsis when it does not fit.</summary>
    Public Shared Function CreateMutedLabel(ByVal text As String) As Label
        Return New Label With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .AutoEllipsis = True,
            .UseMnemonic = False,
            .ForeColor = MutedTextColor
        }
    End Function

    ''' <summary>The dark input look of text boxes and combo boxes.</summary>
    Public Shared Sub StyleInput(ByVal control As Control)
        control.BackColor = ButtonBackColor
        control.ForeColor = TextColor
        If TypeOf control Is TextBox Then
            DirectCast(control, TextBox).BorderStyle = BorderStyle.FixedSingle
        ElseIf TypeOf control Is ComboBox Then
            DirectCast(control, ComboBox).FlatStyle = FlatStyle.Flat
        End If
    End Sub

    ''' <summary>The dark look of a context menu and of the items it holds now.</summary>
    Public Shared Sub StyleMenu(ByVal menu As ContextMenuStrip)
        menu.BackColor = PanelBackColor
        menu.ForeColor = TextColor
        menu.ShowImageMargin = False
        For Each item As ToolStripItem In menu.Items
            item.BackColor = PanelBackColor
            item.ForeColor = TextColor
        Next
    End Sub

    ''' <summary>
    ''' Asks for one line of text in a small modal dialog. Returns the text on OK and an empty string
    ''' on Cancel or when the dialog is closed.
    ''' </summary>
    Public Shared Function ShowTextPrompt(ByVal owner As IWin32Window, ByVal title As String, ByVal prompt As String, ByVal initialText As String) As String
        Using dialog As New Form
            ApplyDialogBase(dialog, title, 520, 150)
            Dim promptLabel As New Label With {.Text = prompt, .Location = New Point(18, 14), .Size = New Size(484, 36), .UseMnemonic = False}
            Dim textBox As New TextBox With {.Text = If(initialText, String.Empty), .Location = New Point(18, 54), .Width = 484}
            StyleInput(textBox)
            Dim cancelButton = CreateButton("Cancel")
            cancelButton.DialogResult = DialogResult.Cancel
            Dim okButton = CreateButton("OK", True)
            okButton.DialogResult = DialogResult.OK
            dialog.Controls.Add(promptLabel)
            dialog.Controls.Add(textBox)
            dialog.Controls.Add(CreateFooter(cancelButton, okButton))
            dialog.AcceptButton = okButton
            dialog.CancelButton = cancelButton
            dialog.ActiveControl = textBox
            textBox.SelectAll()
            Return If(dialog.ShowDialog(owner) = DialogResult.OK, textBox.Text, String.Empty)
        End Using
    End Function

End Class

End Namespace
