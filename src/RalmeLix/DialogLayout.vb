' Shared helpers that build a three-column settings form in a TableLayoutPanel: a fixed 150-pixel
' caption column, a field column that stretches, and a fixed 130-pixel action column. Each Add
' method appends one fixed-height row and places its controls in that last row. Rows therefore
' appear in call order, and the table must come from CreateTable so its columns exist.
Namespace RalmeLix

Friend NotInheritable Class DialogLayout

    ''' <summary>
    ''' The private constructor prevents instances, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CreateTable() As TableLayoutPanel
        Dim table As New TableLayoutPanel With {
         .Dock = DockStyle.Fill,
         .Padding = New Padding(20, 12, 20, 8),
         .ColumnCount = 3
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        Return table
    End Function

    Public Shared Sub AddSection(ByVal table As TableLayoutPanel, ByVal title As String)
        Dim sectionLabel = ZenvinorUiTheme.CreateSectionLabel(title)
        sectionLabel.Dock = DockStyle.Fill
        ' Section rows are 34 pixels high, and the title spans all three columns.
        AddRow(table, 34)
        table.Controls.Add(sectionLabel, 0, table.RowCount - 1)
        table.SetColumnSpan(sectionLabel, 3)
    End Sub

    Public Shared Sub AddField(ByVal table As TableLayoutPanel, ByVal caption As String, ByVal field As Control, Optional ByVal action As Control = Nothing)
        AddRow(table, 38)
        Dim rowIndex = table.RowCount - 1
        Dim captionLabel As New Label With {
         .Text = caption,
         .Dock = DockStyle.Fill,
         .TextAlign = ContentAlignment.MiddleLeft,
         .ForeColor = ZenvinorUiTheme.TextColor
        }
        table.Controls.Add(captionLabel, 0, rowIndex)
        ' The left and right anchors stretch the field across its column. The action keeps its own
        ' width because it is anchored left only.
        field.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        table.Controls.Add(field, 1, rowIndex)
        If action IsNot Nothing Then
            action.Anchor = AnchorStyles.Left
            table.Controls.Add(action, 2, rowIndex)
        End If
    End Sub

    Public Shared Sub AddHint(ByVal table As TableLayoutPanel, ByVal text As String, ByVal height As Integer)
        AddRow(table, height)
        Dim hintLabel = ZenvinorUiTheme.CreateMutedLabel(text)
        hintLabel.TextAlign = ContentAlignment.TopLeft
        hintLabel.AutoEllipsis = False
        ' The hint starts in the field column and spans the action column, so it lines up under
        ' the fields. With AutoEllipsis off, the caller must pick a height that fits the text.
        table.Controls.Add(hintLabel, 1, table.RowCount - 1)
        table.SetColumnSpan(hintLabel, 2)
    End Sub

    Private Shared Sub AddRow(ByVal table As TableLayoutPanel, ByVal height As Integer)
        ' RowCount and the row style are added together, so RowCount - 1 always indexes the new
        ' row and every row has an absolute height.
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
    End Sub

    Public Shared Function CreateCheckBox(ByVal text As String, ByVal isChecked As Boolean) As CheckBox
        Return New CheckBox With {.Text = text, .Checked = isChecked, .AutoSize = True, .ForeColor = ZenvinorUiTheme.TextColor}
    End Function

End Class

End Namespace
