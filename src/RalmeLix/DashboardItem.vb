Namespace RalmeLix
    '''<summary>A single clickable tile on the Dashboard.</summary>
    Public Class DashboardItem
        ''' <summary>
        ''' Text properties start as empty strings, not Nothing, so callers can test Length without
        ''' a null check.
        ''' </summary>
        Public Property Title As String = String.Empty
        Public Property Detail As String = String.Empty

        ''' <summary>In shortcut mode: the path to the .lnk file. In path mode: the path to the target to start.</summary>
        Public Property Path As String = String.Empty

        ''' <summary>Optional text that is attached to the path when the program starts.</summary>
        Public Property Arguments As String = String.Empty
        Public Property Kind As ItemKind
        Public Property ToolTip As String = String.Empty

        ''' <summary>With a shortcut: what the .lnk points to (target path or URL).</summary>
        Public Property ShortcutTarget As String = String.Empty

        ''' <summary>True = the target no longer exists or is broken.</summary>
        Public Property Warning As Boolean
        Public Property GridRow As Integer
        Public Property GridRowLabel As String = String.Empty
        Public Property GridColumn As Integer

        '''<summary>The version of the exe if it has one; Nothing otherwise.</summary>
        Public Property ProgramVersion As System.Version

        '''<summary>The program's installation folder; empty if there is none.</summary>
        Public Property InstalledFolder As String = String.Empty
    End Class

    ''' <summary>
    ''' A titled set of tiles shown together on the Dashboard.
    ''' </summary>
    Public Class DashboardGroup
        Public Property Title As String = String.Empty
        ''' <summary>
        ''' The list exists from construction, so items can be added without creating it first.
        ''' </summary>
        Public Property Items As New List(Of DashboardItem)
        Public Property IsUserGroup As Boolean
        Public Property IsGrid As Boolean
        Public Property Folder As String = String.Empty

        ''' <summary>Text for a group that has no items yet.</summary>
        Public Property EmptyText As String = String.Empty
    End Class
End Namespace
