' A fixed-size, focusable control that draws one dashboard item as a tile with an icon, a title
' and a one-line detail. The hover flag and focus changes only trigger repaints, and OnPaint reads
' them to pick the background and border colors. Pressing the mouse on a tile gives it keyboard
' focus.
Namespace RalmeLix

Public Class DashboardTile
    Inherits Control

    Public Const TileWidth As Integer = 132
    Public Const TileHeight As Integer = 108

    ''' <summary>
    ''' Supplied by the caller. The tile draws it on every paint and never disposes it.
    ''' </summary>
    Private ReadOnly m_Icon As Bitmap
    Private m_Hover As Boolean

    ''' <summary>
    ''' One font shared by every tile, so it is created once and not disposed per instance.
    ''' </summary>
    Private Shared ReadOnly DetailFont As New Font("Segoe UI", 8)

    Public ReadOnly Property Item As DashboardItem
    Public ReadOnly Property Group As DashboardGroup

    Public Sub New(ByVal item As DashboardItem, ByVal group As DashboardGroup, ByVal icon As Bitmap)
        Me.Item = item
        Me.Group = group
        m_Icon = icon
        ' UserPaint, AllPaintingInWmPaint and OptimizedDoubleBuffer route all drawing through
        ' OnPaint into a back buffer to avoid flicker. Selectable lets the tile take focus, and
        ' ResizeRedraw repaints it after a size change.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
         Or ControlStyles.Selectable Or ControlStyles.ResizeRedraw, True)
        Size = New Size(TileWidth, TileHeight)
        Margin = New Padding(0, 0, 8, 8)
        TabStop = True
        Cursor = Cursors.Default
        BackColor = ZenvinorUiTheme.PanelBackColor
        ForeColor = ZenvinorUiTheme.TextColor
        Font = New Font("Segoe UI", 9)
        AccessibleName = item.Title
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        m_Hover = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        m_Hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Taking focus on mouse down makes the clicked tile draw its accent border.
        Focus()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(If(m_Hover, ZenvinorUiTheme.ButtonBackColor, ZenvinorUiTheme.PanelBackColor))
        Using pen = New Pen(If(Focused, ZenvinorUiTheme.AccentColor, ZenvinorUiTheme.BorderLineColor))
            ' The rectangle is drawn at Width - 1 and Height - 1 because a one-pixel pen at Width
            ' would fall outside the control.
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
        ' The 32x32 icon is centered horizontally: (132 - 32) \ 2 = 50. The title box then starts
        ' at y 50 with 34 pixels, enough for about two wrapped lines, and the detail line sits at
        ' y 86.
        e.Graphics.DrawImage(m_Icon, (Width - 32) \ 2, 12, 32, 32)
        TextRenderer.DrawText(e.Graphics, Item.Title, Font, New Rectangle(6, 50, Width - 12, 34),
         ZenvinorUiTheme.TextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.WordBreak _
         Or TextFormatFlags.TextBoxControl Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
        ' The detail text switches to the warning color when Item.Warning is set. It stays on one
        ' line and is cut with an ellipsis.
        TextRenderer.DrawText(e.Graphics, Item.Detail, DetailFont, New Rectangle(6, 86, Width - 12, 16),
         (If(Item.Warning, ZenvinorUiTheme.WarningColor, ZenvinorUiTheme.MutedTextColor)),
         TextFormatFlags.HorizontalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
    End Sub

End Class

End Namespace
