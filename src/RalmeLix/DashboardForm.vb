' Builds the main dashboard window: a search toolbar, a scrolling flow panel of group headers and
' tiles, a footer of action buttons and a status bar. The data comes from two sources that are
' refreshed separately. ScanProgramsAndEplan fills the program, script and m_EplanGroup groups
' from scans, and ReloadShortcuts reads the user groups from the shortcuts folder, which a
' FileSystemWatcher and a debounce timer keep current. RebuildView discards every control in the
' panel and recreates them from VisibleGroups; ApplyFilter then sets visibility from the search
' text and the fold state stored in the settings. Context menus act on m_MenuTile or m_MenuGroup,
' which ShowTileMenu and ShowGroupMenu set just before showing a menu, and each change made on
' disk is followed by a reload and a rebuild.
Imports System.ComponentModel
Imports System.IO
Imports System.Text

Namespace RalmeLix
''' <summary>
''' One form holds all the state for the view. The tile, row and filler lists are valid only until
''' the next RebuildView, which disposes the controls they point to and refills the lists.
''' </summary>
Public Class DashboardForm
    Inherits Form

    ''' <summary>
    ''' Replaced as a whole only in ShowSettings, and only after the new object has been saved.
    ''' Everywhere else it is changed in place and then written with SaveSettings.
    ''' </summary>
    Private m_Settings As DashboardSettings

    ''' <summary>
    ''' Holds every header, empty-group label, tile and grid filler in display order. Flow breaks
    ''' set on the last control of each line make each group, and each grid line, start on its own
    ''' row.
    ''' </summary>
    Private ReadOnly m_GroupsPanel As New FlowLayoutPanel()
    Private ReadOnly m_SearchBox As New TextBox()
    Private ReadOnly m_CountLabel As New Label()
    Private ReadOnly m_TopMostCheck As New CheckBox()
    Private ReadOnly m_StatusLabel As New Label()
    ''' <summary>
    ''' Taken from the status bar built in BuildLayout as the first label that is not m_StatusLabel.
    ''' It stays Nothing if the bar has no such label, which is why RebuildView checks it before
    ''' use.
    ''' </summary>
    Private m_FolderLabel As Label
    Private m_HeaderTitle As Label
    Private m_HeaderBrand As Label
    Private ReadOnly m_VersionLabel As New Label()
    Private ReadOnly m_ToolTip As New ToolTip()
    Private ReadOnly m_TileMenu As New ContextMenuStrip()
    Private ReadOnly m_GroupMenu As New ContextMenuStrip()

    ''' <summary>
    ''' Debounces watcher events. Each event restarts the timer, so a burst of changes such as
    ''' copying many files causes a single reload once the folder has been quiet for the interval.
    ''' </summary>
    Private ReadOnly m_ReloadTimer As New Timer()

    Private m_Watcher As FileSystemWatcher

    ''' <summary>
    ''' These three fields are Nothing when their setting is off. VisibleGroups and Signature skip
    ''' them in that case.
    ''' </summary>
    Private m_ProgramGroup As DashboardGroup
    Private m_EplanGroup As DashboardGroup
    Private m_ScriptGroup As DashboardGroup
    Private m_UserGroups As List(Of DashboardGroup) = New List(Of DashboardGroup)()
    ''' <summary>
    ''' Stays MinValue until the first scan. FormActivated uses this to skip rescanning before the
    ''' Shown handler has loaded anything.
    ''' </summary>
    Private m_LastProgramScan As DateTime = DateTime.MinValue

    ''' <summary>
    ''' These four lists are cleared and refilled together in RebuildView. m_Rows holds headers and
    ''' empty-group labels, and m_HeaderRows is the header subset of m_Rows. Tiles and grid fillers
    ''' have their own lists because ApplyFilter treats each kind differently.
    ''' </summary>
    Private ReadOnly m_Tiles As New List(Of DashboardTile)()
    Private ReadOnly m_Rows As New List(Of Control)()
    Private ReadOnly m_HeaderRows As New HashSet(Of Control)()
    Private ReadOnly m_GridFillers As New List(Of Control)()

    ''' <summary>
    ''' Set by ShowTileMenu and ShowGroupMenu right before the menu opens. The menu item handlers
    ''' read these fields when clicked instead of receiving the tile or group as an argument.
    ''' </summary>
    Private m_MenuTile As DashboardTile
    Private m_MenuGroup As DashboardGroup
    Private m_AdminMenuItem As ToolStripMenuItem
    Private m_RenameMenuItem As ToolStripMenuItem
    Private m_DeleteMenuItem As ToolStripMenuItem
    Private m_UninstallMenuItem As ToolStripMenuItem
    Private m_HelpPdfMenuItem As ToolStripMenuItem
    Private m_DashboardManualMenuItem As ToolStripMenuItem
    Private m_DashboardManualSeparator As ToolStripSeparator
    Private m_RenameGroupMenuItem As ToolStripMenuItem
    Private m_DeleteGroupMenuItem As ToolStripMenuItem
    Private m_AddHereMenuItem As ToolStripMenuItem
    Private m_OpenFolderMenuItem As ToolStripMenuItem
    Private m_NewGroupMenuItem As ToolStripMenuItem
    Private m_UserGroupSeparator As ToolStripSeparator
    Private m_OpenAllMenuItem As ToolStripMenuItem
    Private m_OpenAllSeparator As ToolStripSeparator
    Private m_ToggleGroupMenuItem As ToolStripMenuItem
    Private m_HeaderHint As Label
    ''' <summary>
    ''' Remember the tile and time of the last single-click start. TileMouseUp uses them to ignore
    ''' the second release of a double-click.
    ''' </summary>
    Private m_LastClickStartTile As DashboardTile
    Private m_LastClickStartTime As DateTime = DateTime.MinValue

    Public Sub New()
        Try
            ' A failed load does not stop startup: the fallback below uses default settings and
            ' tells the user which file could not be read.
            m_Settings = DashboardSettings.Load()
        Catch ex As Exception
            ' Settings are a convenience: never refuse to start over them.
            m_Settings = New DashboardSettings()
            ' Uses the form-less MessageBox overload because the window does not exist yet at this
            ' point.
            MessageBox.Show("The settings could not be read; defaults are used." & Environment.NewLine &
                            DashboardSettings.GetSettingsFile() & Environment.NewLine &
                            ex.Message, "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ZenvinorUiTheme.ApplyFormBase(Me, m_Settings.GetWindowTitle())
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1120, 780)
        ' MinimumSize must be set before ApplySavedBounds, which enlarges saved sizes that are
        ' smaller than this minimum.
        MinimumSize = New Size(1120, 480)
        Icon = ShellIcons.GetWindowIcon(GetType(DashboardForm).Assembly.Location)
        KeyPreview = True

        ' Restores the saved position and size before the controls are built, so the layout is
        ' created at the final window size.
        ApplySavedBounds(m_Settings.WindowBounds)
        BuildLayout()
        BuildMenus()

        ' Setting Checked raises CheckedChanged through the handler added in BuildLayout.
        ' TopMostChanged then sees an unchanged value and does not save the settings again.
        TopMost = m_Settings.AlwaysOnTop
        m_TopMostCheck.Checked = m_Settings.AlwaysOnTop

        ' With a 600 ms interval, a folder that keeps changing is reloaded 600 ms after its last
        ' change.
        m_ReloadTimer.Interval = 600
        AddHandler m_ReloadTimer.Tick, Sub(sender As Object, e As EventArgs)
                                           ' Stopping first makes each burst of events cause
                                           ' exactly one reload. Only the shortcuts are read
                                           ' again; the program and release scans are left alone.
                                           m_ReloadTimer.Stop()
                                           ReloadShortcuts()
                                           RebuildView()
                                           SetStatus("Shortcuts folder changed: reloaded.")
                                       End Sub

        AddHandler KeyDown, AddressOf FormKeyDown
        AddHandler Activated, AddressOf FormActivated
        AddHandler FormClosing, AddressOf FormClosingHandler
        ' The first full scan runs when the window is first shown, not in the constructor, so the
        ' empty window appears before the slow disk work starts. ReloadAll also sets
        ' m_LastProgramScan, which enables the rescan in FormActivated.
        AddHandler Shown, Sub(sender As Object, e As EventArgs)
                              ReloadAll()
                              EnsureAppShortcuts()
                          End Sub
    End Sub

    ' After installing a package that contains the dashboard itself, its
    ' Start menu / desktop shortcut is made to point at the installed program.
    Private Sub InstallDashboardShortcuts(ByVal packages As List(Of PackageInstaller.PackageInfo))
        ' Only a package whose program name equals RalmeLix, ignoring case, counts as the
        ' dashboard itself. The shortcut target is then that package's target folder combined with
        ' its exe name.
        Dim package = packages.FirstOrDefault(Function(p) String.Equals(p.Program, "RalmeLix", StringComparison.OrdinalIgnoreCase))
        If package Is Nothing Then
            Return
        End If
        Try
            ' EnsureOnStart returns an empty string when there is nothing to report; any other
            ' text goes to the status bar.
            Dim message = AppShortcuts.EnsureOnStart(m_Settings,
                IO.Path.Combine(package.TargetFolder, package.Exe))
            If message.Length > 0 Then
                SetStatus(message)
            End If
        Catch ex As Exception
            SetStatus("The Start menu / desktop shortcut could not be created: " & ex.Message)
        End Try
    End Sub

    ' Make sure the dashboard has a Start menu (and optionally desktop) shortcut;
    ' a missing link is created at startup.
    Private Sub EnsureAppShortcuts()
        Try
            ' Points the shortcut at the executable that is running now, unlike
            ' InstallDashboardShortcuts, which points it at a freshly installed copy.
            Dim message = AppShortcuts.EnsureOnStart(m_Settings, Application.ExecutablePath)
            If message.Length > 0 Then
                SetStatus(message)
            End If
        Catch ex As Exception
            SetStatus("The Start menu / desktop shortcut could not be created: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' In WinForms the control added last is docked first. Adding the header last puts it above the
    ''' toolbar, and the Fill panel added first gets whatever space remains after all edges are
    ''' taken.
    ''' </summary>
    Private Sub BuildLayout()
        ' The header (title, version and brand) is added last. First the other
        ' parts are docked: the search bar, the groups panel, the footer with
        ' the action buttons and the status bar.
        Dim toolbar As New Panel()
        toolbar.Dock = DockStyle.Top
        toolbar.Height = 52
        toolbar.BackColor = ZenvinorUiTheme.WindowBackColor

        Dim searchLabel As New Label() With {
            .Text = "Search",
            .AutoSize = True,
            .ForeColor = ZenvinorUiTheme.MutedTextColor,
            .Location = New Point(18, 18)}
        m_SearchBox.Width = 320
        ' Positions are fixed pixel offsets. The label is at x 18, so the box starts at 70 and
        ' ends at 390 with its width of 320.
        m_SearchBox.Location = New Point(searchLabel.Left + 52, 14)
        ZenvinorUiTheme.StyleInput(m_SearchBox)
        ' Every keystroke refilters at once. ApplyFilter only changes visibility; it does not
        ' rebuild the controls.
        AddHandler m_SearchBox.TextChanged, Sub(sender As Object, e As EventArgs)
                                                ApplyFilter()
                                            End Sub
        AddHandler m_SearchBox.KeyDown, AddressOf SearchKeyDown

        m_TopMostCheck.Text = "Always on top"
        m_TopMostCheck.AutoSize = True
        m_TopMostCheck.ForeColor = ZenvinorUiTheme.TextColor
        ' With the search box ending at 390, the checkbox starts at 414 and the machine button at
        ' 560 (set further down). All three positions move if the search box width changes.
        m_TopMostCheck.Location = New Point(m_SearchBox.Right + 24, 16)
        AddHandler m_TopMostCheck.CheckedChanged, AddressOf TopMostChanged

        ' Docked to the right inside the toolbar, so the match count stays at the right edge when
        ' the window is resized.
        m_CountLabel.Dock = DockStyle.Right
        m_CountLabel.Width = 320
        m_CountLabel.Padding = New Padding(0, 0, 18, 0)
        m_CountLabel.TextAlign = ContentAlignment.MiddleRight
        m_CountLabel.ForeColor = ZenvinorUiTheme.MutedTextColor

        toolbar.Controls.Add(searchLabel)
        toolbar.Controls.Add(m_SearchBox)
        toolbar.Controls.Add(m_TopMostCheck)
        ' Shows the Machine ID and company for a ZenviNor license request, and
        ' the path of the ZenviNor Licensed Loader.
        Dim machineButton = ZenvinorUiTheme.CreateButton("Machine && Loader...", False)
        machineButton.AutoSize = True
        ' Placed 170 px after the search box so it clears the "Always on top" checkbox.
        machineButton.Location = New Point(m_SearchBox.Right + 170, 11)
        AddHandler machineButton.Click, Sub(sender As Object, e As EventArgs)
                                            MachineLoaderDialog.Open(Me, m_Settings)
                                        End Sub
        toolbar.Controls.Add(machineButton)
        m_ToolTip.SetToolTip(machineButton,
            "Machine ID and company for a ZenviNor license request (copy or send by mail), " &
            "and the path of the ZenviNor Licensed Loader to load into EPLAN")
        toolbar.Controls.Add(m_CountLabel)
        m_ToolTip.SetToolTip(m_SearchBox,
            "Filter on name, version, path or link (Ctrl+F). Enter starts the first match, Esc clears.")
        m_ToolTip.SetToolTip(m_TopMostCheck, "Keep this window above other windows")

        ' Fill docking with wrapping left-to-right flow lets tiles pack into as many columns as
        ' the window width allows. The full-width header rows force each group onto new lines.
        m_GroupsPanel.Dock = DockStyle.Fill
        m_GroupsPanel.AutoScroll = True
        m_GroupsPanel.FlowDirection = FlowDirection.LeftToRight
        m_GroupsPanel.WrapContents = True
        m_GroupsPanel.Padding = New Padding(18, 0, 8, 12)
        m_GroupsPanel.BackColor = ZenvinorUiTheme.WindowBackColor
        ' The panel itself accepts drops, so files dropped into empty space between tiles still
        ' reach DropDragDrop.
        PrepareDropTarget(m_GroupsPanel)
        ' Rows are sized to the panel width and must follow it whenever the panel is resized.
        AddHandler m_GroupsPanel.Resize, Sub(sender As Object, e As EventArgs)
                                             UpdateRowWidths()
                                         End Sub
        ' A right-click on empty panel space opens the menu of the group above the pointer (see
        ' GroupsPanelMouseUp).
        AddHandler m_GroupsPanel.MouseUp, AddressOf GroupsPanelMouseUp

        Dim closeButton = ZenvinorUiTheme.CreateButton("Close", False)
        AddHandler closeButton.Click, Sub(sender As Object, e As EventArgs)
                                          Close()
                                      End Sub
        Dim addButton = ZenvinorUiTheme.CreateButton("Add shortcut...", True)
        AddHandler addButton.Click, Sub(sender As Object, e As EventArgs)
                                        ShowAddDialog(Nothing, ShortcutKind.FileOrProgram)
                                    End Sub
        Dim newGroupButton = ZenvinorUiTheme.CreateButton("New group...", False)
        AddHandler newGroupButton.Click, Sub(sender As Object, e As EventArgs)
                                             CreateGroup()
                                         End Sub
        Dim folderButton = ZenvinorUiTheme.CreateButton("Open shortcuts folder", False)
        AddHandler folderButton.Click, Sub(sender As Object, e As EventArgs)
                                           OpenShortcutsFolder()
                                       End Sub
        Dim refreshButton = ZenvinorUiTheme.CreateButton("Refresh", False)
        AddHandler refreshButton.Click, Sub(sender As Object, e As EventArgs)
                                            ReloadAll()
                                        End Sub
        Dim settingsButton = ZenvinorUiTheme.CreateButton("Settings...", False)
        AddHandler settingsButton.Click, Sub(sender As Object, e As EventArgs)
                                             ShowSettings()
                                         End Sub
        Dim helpButton = ZenvinorUiTheme.CreateButton("Help (F1)", False)
        AddHandler helpButton.Click, Sub(sender As Object, e As EventArgs)
                                         ShowLocalHelp()
                                     End Sub
        Dim updateButton = ZenvinorUiTheme.CreateButton("Check for updates...", False)
        AddHandler updateButton.Click, Sub(sender As Object, e As EventArgs)
                                           CheckForUpdates()
                                       End Sub
        Dim installButton = ZenvinorUiTheme.CreateButton("Install program...", False)
        AddHandler installButton.Click, Sub(sender As Object, e As EventArgs)
                                            BrowseAndInstall()
                                        End Sub
        ' The install folder shown here is read from the settings at the moment the layout is
        ' built.
        m_ToolTip.SetToolTip(installButton,
            "Install or update ZenviNor programs from a package (.zip) into " & m_Settings.GetInstallFolder() &
            ", or EPLAN scripts for you into " & PackageInstaller.DefaultScriptRoot() &
            ". You can also drop the .zip on this window.")
        m_ToolTip.SetToolTip(closeButton, "Close the dashboard (Esc)")
        m_ToolTip.SetToolTip(addButton,
            "Add a shortcut to a program, file, folder or web link " &
            "(Ctrl+N; Ctrl+L starts with Type web link). You can also drop files or a link from the browser on this window.")
        m_ToolTip.SetToolTip(newGroupButton, "Add a group: a subfolder of the shortcuts folder")
        m_ToolTip.SetToolTip(folderButton,
            "Open the shortcuts folder in Explorer; files you put there appear here automatically")
        m_ToolTip.SetToolTip(refreshButton,
            "Scan again for the latest ZenviNor programs, EPLAN versions and shortcuts (F5)")
        m_ToolTip.SetToolTip(settingsButton,
            "Shortcuts folder, ZenviNor program folders, EPLAN folders, start with Windows")
        m_ToolTip.SetToolTip(helpButton,
            "Open the Dashboard manual (USER_MANUAL.pdf, F1); no internet or license is needed")
        m_ToolTip.SetToolTip(updateButton,
            "Manually check for a signed Dashboard update; installation is never automatic")

        Controls.Add(m_GroupsPanel)
        Controls.Add(toolbar)
        ' The button order in this array is the order passed to CreateFooter.
        Controls.Add(ZenvinorUiTheme.CreateFooter({closeButton, addButton, newGroupButton, folderButton, refreshButton,
                                                 installButton, settingsButton, helpButton, updateButton}))
        Dim statusBar = ZenvinorUiTheme.CreateStatusBar(m_StatusLabel, "-")
        ' The status bar is built by the theme helper, so the second label is found afterwards
        ' instead of being created here.
        m_FolderLabel = statusBar.Controls.OfType(Of Label)().FirstOrDefault(Function(label) label IsNot m_StatusLabel)
        Controls.Add(statusBar)
        Dim header = ZenvinorUiTheme.CreateHeader(m_Settings.GetWindowTitle(), GetHeaderHintText(), Nothing)
        ' The title is taken to be the first label of the header. The hint is found by comparing
        ' its text with GetHeaderHintText, so both must produce the same text at this moment.
        m_HeaderTitle = header.Controls.OfType(Of Label)().First()
        m_HeaderHint = header.Controls.OfType(Of Label)().FirstOrDefault(Function(label) label.Text = GetHeaderHintText())
        ' With AutoSize off and AutoEllipsis on, UpdateWindowTitle can cut a long title to the
        ' room left by the brand mark and the version label.
        m_HeaderTitle.AutoSize = False
        m_HeaderTitle.AutoEllipsis = True
        m_HeaderTitle.UseMnemonic = False
        m_HeaderTitle.Height = 30
        ' Found by its Tag. First throws if the theme header has no label tagged this way, so the
        ' two must stay in step.
        m_HeaderBrand = header.Controls.OfType(Of Label)().First(
            Function(label) Object.Equals(label.Tag, "ZenvinorBrandMark"))
        ' ToString(3) gives major.minor.build and drops the revision number.
        m_VersionLabel.Text = "Dashboard v" & GetType(DashboardForm).Assembly.GetName().Version.ToString(3)
        m_VersionLabel.AutoSize = True
        m_VersionLabel.ForeColor = ZenvinorUiTheme.MutedTextColor
        m_VersionLabel.UseMnemonic = False
        m_VersionLabel.Top = 20
        header.Controls.Add(m_VersionLabel)
        m_ToolTip.SetToolTip(m_VersionLabel,
            "Version of this running RalmeLix" & Environment.NewLine & GetType(DashboardForm).Assembly.Location)
        ' The version label and brand mark are placed from the header width, so each resize
        ' repositions them.
        AddHandler header.Resize, Sub(sender As Object, e As EventArgs)
                                      UpdateWindowTitle()
                                  End Sub
        Controls.Add(header)
        UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' The verb in the hint follows SingleClickStart, so the hint is rebuilt whenever the title is
    ''' updated after a settings change.
    ''' </summary>
    Private Function GetHeaderHintText() As String
        Return "Your shortcuts, files, folders and programs in groups, the latest ZenviNor programs and the installed EPLAN versions. " &
               $"{If(m_Settings.SingleClickStart, "Click", "Double-click")} a tile to start it; click a group name to fold it."
    End Function

    ''' <summary>
    ''' Lays out the header from right to left. Example: header width 1100 and version label 110 put
    ''' the version at 972. With the title at left 18 and a brand mark 80 wide, the title gets at
    ''' most 972-18-80-36 = 838 px, and the brand mark follows 12 px after the title.
    ''' </summary>
    Private Sub UpdateWindowTitle()
        If m_HeaderHint IsNot Nothing Then
            m_HeaderHint.Text = GetHeaderHintText()
        End If
        Text = m_Settings.GetWindowTitle()
        m_HeaderTitle.Text = Text
        m_VersionLabel.Left = m_HeaderTitle.Parent.ClientSize.Width - m_VersionLabel.PreferredWidth - 18
        ' Math.Max keeps the width at least 1 on a very narrow header, where the subtraction would
        ' otherwise go negative.
        Dim maximumTitleWidth = Math.Max(1, m_VersionLabel.Left - m_HeaderTitle.Left - m_HeaderBrand.PreferredWidth - 36)
        ' The title takes its preferred width up to that limit; a longer title is cut with an
        ' ellipsis and shown in full in the tooltip.
        m_HeaderTitle.Width = Math.Min(m_HeaderTitle.GetPreferredSize(Size.Empty).Width, maximumTitleWidth)
        m_HeaderBrand.Left = m_HeaderTitle.Right + 12
        m_ToolTip.SetToolTip(m_HeaderTitle, Text)
    End Sub

    ''' <summary>
    ''' Both context menus are built once. Their handlers read m_MenuTile and m_MenuGroup when
    ''' clicked, and item visibility is set each time a menu is shown.
    ''' </summary>
    Private Sub BuildMenus()
        Dim openItem = DirectCast(m_TileMenu.Items.Add("Open", Nothing,
            Sub(sender As Object, e As EventArgs)
                ' Me.OpenItem is written out because the local variable openItem has the same name
                ' as the method.
                Me.OpenItem(m_MenuTile.Item, False)
            End Sub), ToolStripMenuItem)
        openItem.ShortcutKeyDisplayString = "Enter"
        ' The bold item marks the default action, matching Enter and the click or double-click on
        ' a tile.
        openItem.Font = New Font(openItem.Font, FontStyle.Bold)
        m_AdminMenuItem = DirectCast(m_TileMenu.Items.Add("Run as administrator", Nothing,
            Sub(sender As Object, e As EventArgs)
                Me.OpenItem(m_MenuTile.Item, True)
            End Sub), ToolStripMenuItem)
        m_TileMenu.Items.Add("Open file location", Nothing,
            Sub(sender As Object, e As EventArgs)
                OpenFileLocation(m_MenuTile.Item.Path)
            End Sub)
        m_TileMenu.Items.Add("Copy path", Nothing,
            Sub(sender As Object, e As EventArgs)
                CopyPath(m_MenuTile.Item)
            End Sub)
        m_HelpPdfMenuItem = DirectCast(m_TileMenu.Items.Add("Show help (PDF)", Nothing,
            Sub(sender As Object, e As EventArgs)
                OpenPdf(FindHelpPdf(m_MenuTile.Item))
            End Sub), ToolStripMenuItem)
        m_TileMenu.Items.Add(New ToolStripSeparator())
        m_RenameMenuItem = DirectCast(m_TileMenu.Items.Add("Rename...", Nothing,
            Sub(sender As Object, e As EventArgs)
                RenameShortcut(m_MenuTile)
            End Sub), ToolStripMenuItem)
        m_RenameMenuItem.ShortcutKeyDisplayString = "F2"
        m_DeleteMenuItem = DirectCast(m_TileMenu.Items.Add("Delete shortcut...", Nothing,
            Sub(sender As Object, e As EventArgs)
                DeleteShortcut(m_MenuTile)
            End Sub), ToolStripMenuItem)
        m_DeleteMenuItem.ShortcutKeyDisplayString = "Del"
        m_UninstallMenuItem = DirectCast(m_TileMenu.Items.Add("Uninstall...", Nothing,
            Sub(sender As Object, e As EventArgs)
                UninstallProgram(m_MenuTile.Item)
            End Sub), ToolStripMenuItem)
        ' Styling runs after all items exist, so every item gets the theme.
        ZenvinorUiTheme.StyleMenu(m_TileMenu)

        ' The group menu holds the items for user groups and items that apply to every group.
        ' ShowGroupMenu hides the user-group items and their separators for scanned groups.
        m_OpenAllMenuItem = DirectCast(m_GroupMenu.Items.Add("Open all", Nothing,
            Sub(sender As Object, e As EventArgs)
                OpenAll(m_MenuGroup)
            End Sub), ToolStripMenuItem)
        m_OpenAllMenuItem.Font = New Font(m_OpenAllMenuItem.Font, FontStyle.Bold)
        m_OpenAllSeparator = New ToolStripSeparator()
        m_GroupMenu.Items.Add(m_OpenAllSeparator)
        m_AddHereMenuItem = DirectCast(m_GroupMenu.Items.Add("Add shortcut here...", Nothing,
            Sub(sender As Object, e As EventArgs)
                ShowAddDialog(m_MenuGroup, ShortcutKind.FileOrProgram)
            End Sub), ToolStripMenuItem)
        m_OpenFolderMenuItem = DirectCast(m_GroupMenu.Items.Add("Open folder", Nothing,
            Sub(sender As Object, e As EventArgs)
                OpenFolder(m_MenuGroup.Folder)
            End Sub), ToolStripMenuItem)
        m_UserGroupSeparator = New ToolStripSeparator()
        m_GroupMenu.Items.Add(m_UserGroupSeparator)
        m_NewGroupMenuItem = DirectCast(m_GroupMenu.Items.Add("New group...", Nothing,
            Sub(sender As Object, e As EventArgs)
                CreateGroup()
            End Sub), ToolStripMenuItem)
        m_RenameGroupMenuItem = DirectCast(m_GroupMenu.Items.Add("Rename group...", Nothing,
            Sub(sender As Object, e As EventArgs)
                RenameGroup(m_MenuGroup)
            End Sub), ToolStripMenuItem)
        m_DeleteGroupMenuItem = DirectCast(m_GroupMenu.Items.Add("Delete group...", Nothing,
            Sub(sender As Object, e As EventArgs)
                DeleteGroup(m_MenuGroup)
            End Sub), ToolStripMenuItem)
        m_GroupMenu.Items.Add(New ToolStripSeparator())
        m_ToggleGroupMenuItem = DirectCast(m_GroupMenu.Items.Add("Fold this group", Nothing,
            Sub(sender As Object, e As EventArgs)
                ToggleGroup(m_MenuGroup)
            End Sub), ToolStripMenuItem)
        m_GroupMenu.Items.Add("Fold all groups", Nothing,
            Sub(sender As Object, e As EventArgs)
                SetGroupsCollapsed(VisibleGroups(), True)
            End Sub)
        m_GroupMenu.Items.Add("Unfold all groups", Nothing,
            Sub(sender As Object, e As EventArgs)
                SetGroupsCollapsed(VisibleGroups(), False)
            End Sub)
        m_DashboardManualSeparator = New ToolStripSeparator()
        m_GroupMenu.Items.Add(m_DashboardManualSeparator)
        m_DashboardManualMenuItem = DirectCast(m_GroupMenu.Items.Add("Dashboard manual (PDF)", Nothing,
            Sub(sender As Object, e As EventArgs)
                OpenPdf(GetDashboardManualPath())
            End Sub), ToolStripMenuItem)
        ZenvinorUiTheme.StyleMenu(m_GroupMenu)
    End Sub

    ''' <summary>
    ''' Reads "x,y,width,height" as written by FormClosingHandler. Example: "100,50,900,600" becomes
    ''' a 1120 x 600 window at 100,50, because the width is raised to MinimumSize. Nothing, a wrong
    ''' number of parts or any part that is not an integer leaves the default centred placement.
    ''' </summary>
    Private Sub ApplySavedBounds(ByVal text As String)
        Dim parts = (If(text, String.Empty)).Split(","c)
        If parts.Length <> 4 Then
            Return
        End If
        Dim values(3) As Integer
        For index = 0 To 3
            If Not Integer.TryParse(parts(index), values(index)) Then
                Return
            End If
        Next
        Dim savedBounds As New Rectangle(values(0), values(1), Math.Max(MinimumSize.Width, values(2)),
                                         Math.Max(MinimumSize.Height, values(3)))
        ' Only restore a position that is still on a screen (a monitor may be
        ' disconnected).
        If Screen.AllScreens.Any(Function(monitor) monitor.WorkingArea.IntersectsWith(savedBounds)) Then
            ' Manual is required: with CenterScreen still set, the saved position would be
            ' overridden when the form is shown.
            StartPosition = FormStartPosition.Manual
            Me.Bounds = savedBounds
        End If
    End Sub

    ''' <summary>
    ''' A full refresh in a fixed order: the scans first, then the shortcut folder, then one
    ''' rebuild. The Finally restores the cursor even if a scan throws.
    ''' </summary>
    Private Sub ReloadAll()
        Cursor = Cursors.WaitCursor
        Try
            ScanProgramsAndEplan()
            ReloadShortcuts()
            RebuildView()
            SetStatus($"{m_Tiles.Count} item(s) loaded. Latest releases checked at {DateTime.Now:HH:mm:ss}.")
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the three scanned groups and records the time. FormActivated and the install and
    ''' uninstall paths call it without reloading the shortcuts.
    ''' </summary>
    Private Sub ScanProgramsAndEplan()
        ' When ShowPrograms is off the group is Nothing, and the installed and legacy merges below
        ' are skipped as well.
        m_ProgramGroup = If(m_Settings.ShowPrograms, Catalog.ScanPrograms(DashboardSettings.SplitFolders(m_Settings.ProgramFolders)), Nothing)
        If m_ProgramGroup IsNot Nothing Then
            ' Installed ZenviNor programs complete the catalog tiles; they are the
            ' vehicle for starting a program and for a later uninstall.
            Catalog.MergeInstalled(m_ProgramGroup, Catalog.ScanInstalled(m_Settings.GetInstallFolder()))
        End If
        ' Programs that an older dashboard installed in the legacy folder are
        ' read separately and marked as "old folder": they were installed with
        ' administrator rights, and the tooltip tells how to move or remove them.
        Dim legacyFolder = PackageInstaller.LegacyInstallFolder()
        ' Paths are compared without trailing backslashes and ignoring case, so "C:\X\" and "c:\x"
        ' count as one folder. This keeps the same installation from being merged twice.
        If m_ProgramGroup IsNot Nothing AndAlso
           Not String.Equals(legacyFolder.TrimEnd("\"c), m_Settings.GetInstallFolder().TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then
            Dim legacyItems = Catalog.ScanInstalled(legacyFolder)
            For Each item In legacyItems
                ' Relabels the detail text and sets the Warning flag, so these tiles stand out
                ' from installs in the current folder.
                item.Detail = item.Detail.Replace(" installed", " old folder")
                item.Warning = True
                item.ToolTip &= Environment.NewLine & "Installed in " & legacyFolder &
                    " (needs administrator rights). Run the RalmeLix setup to move it to " &
                    m_Settings.GetInstallFolder() & ", or right-click > Uninstall."
            Next
            Catalog.MergeInstalled(m_ProgramGroup, legacyItems)
        End If
        ' Installed EPLAN scripts form their own group, shown right after the
        ' programs. There is no setting for their root: the default script
        ' root is used on every PC.
        m_ScriptGroup = If(m_Settings.ShowPrograms, Catalog.ScanScripts(PackageInstaller.DefaultScriptRoot()), Nothing)
        m_EplanGroup = If(m_Settings.ShowEplan, Catalog.ScanEplan(DashboardSettings.SplitFolders(m_Settings.EplanFolders)), Nothing)
        ' Recorded after every scan, including those triggered by installs, so FormActivated waits
        ' 30 seconds from the latest one.
        m_LastProgramScan = DateTime.Now
    End Sub

    ''' <summary>
    ''' Replaces m_UserGroups with the groups found in the shortcuts folder. When the folder is
    ''' unset or missing, a single placeholder group is used whose EmptyText tells the user why and
    ''' where to fix it.
    ''' </summary>
    Private Sub ReloadShortcuts()
        Dim folder = m_Settings.GetShortcutsFolder()
        If folder.Length > 0 AndAlso Directory.Exists(folder) Then
            m_UserGroups = Catalog.ScanShortcuts(folder)
        Else
            Dim reason As String
            If folder.Length = 0 Then
                reason = "No shortcuts folder chosen yet."
            Else
                reason = "The shortcuts folder does not exist: " & folder & "."
            End If
            m_UserGroups = New List(Of DashboardGroup) From {
                New DashboardGroup() With {.Title = "My shortcuts",
                    .EmptyText = reason & " Click Settings... to choose the folder " &
                    "where your shortcuts are stored (e.g. in Synology Drive, so every PC has the same links)."}}
        End If
        ' Called in both branches, so a folder that vanished or was changed in the settings also
        ' drops or replaces the old watcher.
        WatchFolder(folder)
    End Sub

    ''' <summary>
    ''' Keeps an existing watcher when it already watches this folder and the folder still exists.
    ''' Otherwise the old watcher is disposed, and a new one is created only for a non-empty,
    ''' existing folder.
    ''' </summary>
    Private Sub WatchFolder(ByVal folder As String)
        If m_Watcher IsNot Nothing AndAlso String.Equals(m_Watcher.Path, folder, StringComparison.OrdinalIgnoreCase) AndAlso
           Directory.Exists(folder) Then
            Return
        End If
        If m_Watcher IsNot Nothing Then
            m_Watcher.Dispose()
            m_Watcher = Nothing
        End If
        If folder.Length = 0 OrElse Not Directory.Exists(folder) Then
            Return
        End If
        Try
            m_Watcher = New FileSystemWatcher(folder)
            ' Subdirectories are watched because each subfolder is a group. Directory name changes
            ' cover new, renamed and deleted groups.
            m_Watcher.IncludeSubdirectories = True
            m_Watcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite
            ' Events arrive on the UI thread: no cross-thread calls.
            m_Watcher.SynchronizingObject = Me
            AddHandler m_Watcher.Created, AddressOf FolderChanged
            AddHandler m_Watcher.Deleted, AddressOf FolderChanged
            AddHandler m_Watcher.Changed, AddressOf FolderChanged
            AddHandler m_Watcher.Renamed, AddressOf FolderChanged
            ' Events are enabled only after all handlers are attached. A failure such as an
            ' unreachable network path ends in the status message below, and no watcher is left
            ' behind.
            m_Watcher.EnableRaisingEvents = True
        Catch ex As Exception
            SetStatus("The shortcuts folder is not watched (" & ex.Message & "); press F5 after changes.")
        End Try
    End Sub

    ''' <summary>
    ''' Restarting the timer on each event pushes the reload out until events stop for 600 ms.
    ''' </summary>
    Private Sub FolderChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        m_ReloadTimer.Stop()
        m_ReloadTimer.Start()
    End Sub

    ''' <summary>
    ''' The fixed display order is programs, scripts, m_EplanGroup, then the user groups.
    ''' RebuildView, ApplyFilter, the fold-all items and the group count all depend on it.
    ''' </summary>
    Private Function VisibleGroups() As List(Of DashboardGroup)
        Dim groups As New List(Of DashboardGroup)()
        If m_ProgramGroup IsNot Nothing Then
            groups.Add(m_ProgramGroup)
        End If
        If m_ScriptGroup IsNot Nothing Then
            groups.Add(m_ScriptGroup)
        End If
        If m_EplanGroup IsNot Nothing Then
            groups.Add(m_EplanGroup)
        End If
        groups.AddRange(m_UserGroups)
        Return groups
    End Function

    Private Sub RebuildView()
        ' The layout is suspended while rebuilding, and an active search keeps
        ' the view filtered. The scroll position is kept too: adding tiles must
        ' not jump back to the top.
        Dim scrollPosition = m_GroupsPanel.AutoScrollPosition
        m_GroupsPanel.SuspendLayout()
        ' The array copy is needed because disposing a child removes it from the collection being
        ' looped over.
        For Each child In m_GroupsPanel.Controls.Cast(Of Control)().ToArray()
            child.Dispose()
        Next
        m_Tiles.Clear()
        m_Rows.Clear()
        m_HeaderRows.Clear()
        m_GridFillers.Clear()
        For Each group In VisibleGroups()
            AddGroup(group)
        Next
        m_GroupsPanel.ResumeLayout(True)
        ' Row widths are set after the layout resumes, because new rows start at their default
        ' width.
        UpdateRowWidths()
        ' The new controls start visible. Filtering now reapplies the current search text and the
        ' folded groups.
        ApplyFilter()
        m_GroupsPanel.AutoScrollPosition = New Point(-scrollPosition.X, -scrollPosition.Y)
        Dim shortcutsFolder = m_Settings.GetShortcutsFolder()
        If m_FolderLabel IsNot Nothing Then
            m_FolderLabel.Text = If(shortcutsFolder.Length > 0, "Shortcuts: " & shortcutsFolder, "No shortcuts folder (Settings...)")
        End If
    End Sub

    ''' <summary>
    ''' Adds one group to the panel: a clickable header, then an empty-state label, a grid or a flat
    ''' run of tiles. Each control gets the group as Tag or property so clicks, drops and filtering
    ''' can find it.
    ''' </summary>
    Private Sub AddGroup(ByVal group As DashboardGroup)
        Dim header As New Label()
        header.AutoSize = False
        header.Height = 34
        header.Margin = New Padding(0, 6, 0, 6)
        header.Padding = New Padding(0, 0, 0, 4)
        header.TextAlign = ContentAlignment.BottomLeft
        ' The Tag links the header to its group. UpdateHeaderText, RowMouseUp, ApplyFilter and
        ' FindDropFolder all read it.
        header.Tag = group
        header.UseMnemonic = False
        header.Cursor = Cursors.Hand
        UpdateHeaderText(header)
        ZenvinorUiTheme.ApplySectionStyle(header)
        PrepareDropTarget(header)
        AddHandler header.MouseUp, AddressOf RowMouseUp
        m_ToolTip.SetToolTip(header, If(group.IsUserGroup, group.Folder & Environment.NewLine, String.Empty) &
            "Click: fold or unfold this group. Right-click: " &
            If(group.IsUserGroup, "open all, add, open, rename or delete this group, fold all groups. " &
            "Drop files here to add them to this group.", "fold or unfold all groups."))
        m_GroupsPanel.Controls.Add(header)
        ' The break after the header plus the full width from UpdateRowWidths give the header a
        ' line of its own.
        m_GroupsPanel.SetFlowBreak(header, True)
        m_Rows.Add(header)
        m_HeaderRows.Add(header)
        ' An empty group shows its EmptyText as a row. It counts in m_Rows but not in
        ' m_HeaderRows, so it stays hidden during a search.
        If group.Items.Count = 0 Then
            Dim emptyLabel As New Label()
            emptyLabel.AutoSize = False
            emptyLabel.Height = 44
            emptyLabel.Margin = New Padding(0, 0, 0, 8)
            emptyLabel.ForeColor = ZenvinorUiTheme.MutedTextColor
            emptyLabel.Text = group.EmptyText
            emptyLabel.Tag = group
            PrepareDropTarget(emptyLabel)
            AddHandler emptyLabel.MouseUp, AddressOf RowMouseUp
            m_GroupsPanel.Controls.Add(emptyLabel)
            m_GroupsPanel.SetFlowBreak(emptyLabel, True)
            m_Rows.Add(emptyLabel)
            Return
        End If
        If group.IsGrid Then
            AddGridTiles(group)
            Return
        End If
        Dim lastTile As DashboardTile = Nothing
        For Each item In group.Items
            ' Only the last tile is kept, because the flow break after it is all a flat group
            ' needs.
            lastTile = AddTile(item, group)
        Next
        ' A flow row shows one group in full; the next group starts on a new row.
        m_GroupsPanel.SetFlowBreak(lastTile, True)
    End Sub

    ''' <summary>
    ''' Builds text such as "▼  TOOLS   3": an arrow for the fold state, the upper-cased title and
    ''' the item count. The count is left out when the group is empty.
    ''' </summary>
    Private Sub UpdateHeaderText(ByVal header As Control)
        Dim group = DirectCast(header.Tag, DashboardGroup)
        header.Text = If(m_Settings.IsCollapsed(GetGroupKey(group)), "▶", "▼") & "  " &
            group.Title.ToUpperInvariant() & If(group.Items.Count > 0, "   " & group.Items.Count.ToString(), String.Empty)
    End Sub

    ''' <summary>
    ''' Builds the key for the fold state in the settings. A scanned group titled Programs gives
    ''' "group:Programs", the shortcuts folder itself gives "folder:", and a subfolder such as
    ''' D:\Links\02 Office gives "folder:02 Office". Because the per-PC path is left out, the same
    ''' folder synced to another PC keeps its fold state.
    ''' </summary>
    Private Function GetGroupKey(ByVal group As DashboardGroup) As String
        If Not group.IsUserGroup Then
            Return "group:" & group.Title
        End If
        ' The shortcuts folder and its subfolders are keyed without the per-PC
        ' path: the root folder as "folder:", a subfolder by its own name.
        If String.Equals(group.Folder.TrimEnd("\"c), m_Settings.GetShortcutsFolder().TrimEnd("\"c),
                         StringComparison.OrdinalIgnoreCase) Then
            Return "folder:"
        End If
        Return "folder:" & Path.GetFileName(group.Folder.TrimEnd("\"c))
    End Function

    ''' <summary>
    ''' Stores all changes, then saves once. Headers are relabelled and ApplyFilter rehides tiles
    ''' without rebuilding, so the scroll position and focus are kept.
    ''' </summary>
    Private Sub SetGroupsCollapsed(ByVal groups As IEnumerable(Of DashboardGroup), ByVal collapsed As Boolean)
        For Each group In groups
            m_Settings.SetCollapsed(GetGroupKey(group), collapsed)
        Next
        SaveSettings()
        For Each header In m_HeaderRows
            UpdateHeaderText(header)
        Next
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Flips one group's stored state and reports the new state by name.
    ''' </summary>
    Private Sub ToggleGroup(ByVal group As DashboardGroup)
        Dim collapsed = Not m_Settings.IsCollapsed(GetGroupKey(group))
        SetGroupsCollapsed({group}, collapsed)
        SetStatus(If(collapsed, "Folded: ", "Unfolded: ") & group.Title)
    End Sub

    ''' <summary>
    ''' Creates the tile with its shell icon, tooltip, handlers and drop target. The tile is added
    ''' to m_Tiles but not to m_Rows, so its width is not stretched.
    ''' </summary>
    Private Function AddTile(ByVal item As DashboardItem, ByVal group As DashboardGroup) As DashboardTile
        Dim tile As New DashboardTile(item, group, ShellIcons.GetIcon(item.Path))
        ' The hand cursor signals that a single click starts the tile when SingleClickStart is on.
        tile.Cursor = If(m_Settings.SingleClickStart, Cursors.Hand, Cursors.Default)
        m_ToolTip.SetToolTip(tile, item.Title &
            If(item.Detail.Length > 0, " (" & item.Detail & ")", String.Empty) &
            Environment.NewLine & item.ToolTip)
        AddHandler tile.MouseUp, AddressOf TileMouseUp
        AddHandler tile.MouseDoubleClick, AddressOf TileMouseDoubleClick
        AddHandler tile.KeyDown, AddressOf TileKeyDown
        PrepareDropTarget(tile)
        m_GroupsPanel.Controls.Add(tile)
        m_Tiles.Add(tile)
        Return tile
    End Function

    ''' <summary>
    ''' Lays out a grid group line by line. Columns are sorted ascending and rows descending. A row
    ''' takes as many lines as its fullest column. Example: column 1 with two items and column 2
    ''' with one give two lines; the second line has a blank label, column 1's second item and a
    ''' filler panel under column 2.
    ''' </summary>
    Private Sub AddGridTiles(ByVal group As DashboardGroup)
        Dim columns = group.Items.Select(Function(item) item.GridColumn).Distinct().OrderBy(Function(column) column).ToList()
        For Each row In group.Items.Select(Function(item) item.GridRow).Distinct().OrderByDescending(Function(rowNumber) rowNumber).ToList()
            Dim items = group.Items.Where(Function(item) item.GridRow = row).ToList()
            ' The first line of a grid row carries the row name on the left
            ' edge; further lines get an empty label of the same size.
            For verticalIndex = 0 To items.GroupBy(Function(cell) cell.GridColumn).Max(Function(cell) cell.Count()) - 1
                Dim headerLabel As New Label()
                headerLabel.AutoSize = False
                ' The row label has the tile height, so label and tiles line up on the same flow
                ' line.
                headerLabel.Size = New Size(56, DashboardTile.TileHeight)
                headerLabel.Margin = New Padding(0, 0, 8, 8)
                headerLabel.TextAlign = ContentAlignment.MiddleLeft
                headerLabel.ForeColor = ZenvinorUiTheme.MutedTextColor
                headerLabel.Font = New Font("Segoe UI Semibold", 11.0F)
                ' Only the first line of a grid row shows the row name; the lines below keep the
                ' space empty.
                headerLabel.Text = If(verticalIndex = 0, items(0).GridRowLabel, String.Empty)
                Dim lastControl As Control = AddGridFiller(headerLabel, group)
                For Each column In columns
                    Dim cellItems = items.Where(Function(item) item.GridColumn = column).ToList()
                    If verticalIndex < cellItems.Count Then
                        lastControl = AddTile(cellItems(verticalIndex), group)
                    Else
                        ' A filler the size of a tile holds the place of a missing cell so the
                        ' columns on later lines stay aligned.
                        Dim filler As New Panel()
                        filler.Size = New Size(DashboardTile.TileWidth, DashboardTile.TileHeight)
                        filler.Margin = New Padding(0, 0, 8, 8)
                        filler.BackColor = ZenvinorUiTheme.WindowBackColor
                        lastControl = AddGridFiller(filler, group)
                    End If
                Next
                ' A flow row shows one line of the grid; the next starts on a new row.
                m_GroupsPanel.SetFlowBreak(lastControl, True)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fillers and row labels get the group as Tag and accept drops, so a drop on them lands in
    ''' that group. They are tracked apart from tiles so the search can hide them all.
    ''' </summary>
    Private Function AddGridFiller(ByVal filler As Control, ByVal group As DashboardGroup) As Control
        filler.Tag = group
        PrepareDropTarget(filler)
        m_GroupsPanel.Controls.Add(filler)
        m_GridFillers.Add(filler)
        Return filler
    End Function

    ''' <summary>
    ''' Example: a client width of 1080 minus the 18 + 8 px horizontal padding minus 4 gives rows
    ''' 1050 px wide. The floor of 200 keeps rows usable in a very narrow panel.
    ''' </summary>
    Private Sub UpdateRowWidths()
        Dim width = Math.Max(200, m_GroupsPanel.ClientSize.Width - m_GroupsPanel.Padding.Horizontal - 4)
        For Each row In m_Rows
            row.Width = width
        Next
    End Sub

    ''' <summary>
    ''' Sets visibility in three passes: tiles, rows, then grid fillers. Layout is suspended around
    ''' them so the panel is arranged once.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim text = m_SearchBox.Text.Trim()
        Dim searching = text.Length > 0
        Dim matchCount = 0
        ' Stays empty while searching, because the fold state is ignored during a search.
        Dim collapsedGroups As New HashSet(Of DashboardGroup)()
        Dim collapsedKeys = m_Settings.GetCollapsedKeys()
        If Not searching Then
            ' While searching, tiles in a folded group still show up; outside
            ' the search a folded group shows only its header.
            For Each group In VisibleGroups()
                If collapsedKeys.Contains(GetGroupKey(group)) Then
                    collapsedGroups.Add(group)
                End If
            Next
        End If
        m_GroupsPanel.SuspendLayout()
        For Each tile In m_Tiles
            ' While searching, a tile shows only if it matches. Otherwise it shows unless its
            ' group is folded.
            tile.Visible = If(searching, Matches(tile.Item, text), Not collapsedGroups.Contains(tile.Group))
            If tile.Visible Then
                matchCount += 1
            End If
        Next
        For Each row In m_Rows
            Dim group = DirectCast(row.Tag, DashboardGroup)
            Dim isHeader = m_HeaderRows.Contains(row)
            ' While searching, only headers of groups with a visible match are shown and
            ' empty-group labels stay hidden. Outside a search, headers always show and empty
            ' labels follow the fold state.
            row.Visible = If(searching, isHeader AndAlso m_Tiles.Any(Function(tile) tile.Group Is group AndAlso tile.Visible),
                isHeader OrElse Not collapsedGroups.Contains(group))
        Next
        For Each filler In m_GridFillers
            ' Hidden during any search, so matching grid tiles pack together instead of keeping
            ' empty grid cells.
            filler.Visible = Not searching AndAlso Not collapsedGroups.Contains(DirectCast(filler.Tag, DashboardGroup))
        Next
        m_GroupsPanel.ResumeLayout(True)
        ' A search shows "matches of total". Otherwise the label shows the total tiles and the
        ' number of groups, folded groups included.
        m_CountLabel.Text = If(searching,
            $"{matchCount} of {m_Tiles.Count} item(s) match",
            $"{m_Tiles.Count} item(s) in {VisibleGroups().Count} group(s)")
    End Sub

    ''' <summary>
    ''' Case-insensitive substring match on title, detail and tooltip. An empty search never gets
    ''' here, because ApplyFilter only calls this while searching.
    ''' </summary>
    Private Shared Function Matches(ByVal item As DashboardItem, ByVal text As String) As Boolean
        Return item.Title.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            item.Detail.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            item.ToolTip.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Starts one item. A path that no longer exists triggers a full ReloadAll so the stale tile
    ''' disappears. Script items are shown and their path copied instead of being run. Everything
    ''' else goes through CreateStartInfo and Process.Start.
    ''' </summary>
    Private Sub OpenItem(ByVal item As DashboardItem, ByVal asAdministrator As Boolean)
        If Not File.Exists(item.Path) AndAlso Not Directory.Exists(item.Path) Then
            MessageBox.Show(Me, "'" & item.Title & "' no longer exists:" & Environment.NewLine &
                            item.Path & Environment.NewLine & Environment.NewLine &
                            "The dashboard is refreshed.", "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ReloadAll()
            Return
        End If
        If item.Kind = ItemKind.Script Then
            ' An EPLAN script is loaded inside EPLAN and never executed from here.
            ' Show the script and give the path, ready to paste into EPLAN's load dialog.
            OpenFileLocation(item.Path)
            Try
                ' The clipboard can be busy with another process and throw. The Catch then still
                ' tells the user how to load the script by path.
                Clipboard.SetText(item.Path)
                ' A .kds path gets loader instructions; any other script path gets the manual load
                ' steps.
                SetStatus(If(item.Path.EndsWith(".kds", StringComparison.OrdinalIgnoreCase),
                             "Path copied: " & item.Path & " - the ZenviNor Licensed Loader loads this licensed " &
                             "module at the next EPLAN start (or ZenviNor Tools > Licenses > Manage > Sync scripts).",
                             "Path copied: " & item.Path & " - in EPLAN: Utilities > Scripts > Load, paste the path (Ctrl+V). " &
                             "Already loaded? Unload it first."))
            Catch ex As Exception
                SetStatus("In EPLAN: Utilities > Scripts > Load and pick " & item.Path)
            End Try
            Return
        End If
        Dim startInfo = CreateStartInfo(item, asAdministrator)
        Try
            Process.Start(startInfo)
            SetStatus("Started: " & item.Title &
                      If(item.Detail.Length > 0, " (" & item.Detail & ")", String.Empty) & " - " & item.Path)
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            ' The user cancelled the administrator (UAC) prompt.
            SetStatus("Cancelled: " & item.Title)
        Catch ex As Exception
            MessageBox.Show(Me, "'" & item.Title & "' could not be started." & Environment.NewLine &
                            Environment.NewLine & item.Path & Environment.NewLine & ex.Message,
                            "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shell execute lets documents, folders, .lnk and .url files open through their associations.
    ''' It is also required for the "runas" verb. Only Program and Eplan kinds start in their own
    ''' folder.
    ''' </summary>
    Private Shared Function CreateStartInfo(ByVal item As DashboardItem, ByVal asAdministrator As Boolean) As ProcessStartInfo
        Dim startInfo As New ProcessStartInfo(item.Path)
        startInfo.UseShellExecute = True
        startInfo.Arguments = item.Arguments
        If item.Kind = ItemKind.Program OrElse item.Kind = ItemKind.Eplan Then
            startInfo.WorkingDirectory = Path.GetDirectoryName(item.Path)
        End If
        If asAdministrator Then
            startInfo.Verb = "runas"
        End If
        Return startInfo
    End Function

    ' Start every shortcut, file and program of a group after one confirmation.
    ' EPLAN scripts are left out: they are loaded inside EPLAN.
    Private Sub OpenAll(ByVal group As DashboardGroup)
        ' Scripts are excluded here and in the count ShowGroupMenu shows, so both agree.
        Dim items = group.Items.Where(Function(item) item.Kind <> ItemKind.Script).ToList()
        If items.Count = 0 Then
            Return
        End If
        ' The confirmation lists at most 15 titles. With 20 items it shows 15 lines and "- ... and
        ' 5 more".
        Dim preview = String.Join(Environment.NewLine, items.Take(15).Select(Function(item) "- " & item.Title)) &
            If(items.Count > 15, Environment.NewLine & "- ... and " & (items.Count - 15).ToString() & " more", String.Empty)
        If MessageBox.Show(Me, "Open all " & items.Count.ToString() & " item(s) of '" & group.Title & "'?" & Environment.NewLine &
                           Environment.NewLine & preview, "RalmeLix",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        Dim failures As New List(Of String)()
        Dim started = 0
        Cursor = Cursors.WaitCursor
        Try
            ' Each item is tried on its own: a missing path, a cancelled prompt or any other error
            ' is recorded, and the loop goes on with the next item.
            For Each item In items
                If Not File.Exists(item.Path) AndAlso Not Directory.Exists(item.Path) Then
                    failures.Add(item.Title & ": no longer exists (" & item.Path & ")")
                    Continue For
                End If
                Try
                    Process.Start(CreateStartInfo(item, False))
                    started += 1
                Catch ex As Win32Exception When ex.NativeErrorCode = 1223
                    ' The administrator (UAC) prompt was cancelled.
                    failures.Add(item.Title & ": cancelled")
                Catch ex As Exception
                    failures.Add(item.Title & ": " & ex.Message)
                End Try
            Next
        Finally
            Cursor = Cursors.Default
        End Try
        ' The status bar always gets the count; the list of failures appears only when there was
        ' at least one.
        SetStatus($"Open all '{group.Title}': {started} of {items.Count} started.")
        If failures.Count > 0 Then
            MessageBox.Show(Me, $"{failures.Count} of {items.Count} item(s) of '{group.Title}' could not be opened:" &
                Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, failures),
                "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' "/select," with the quoted path opens Explorer on the containing folder with the item
    ''' highlighted.
    ''' </summary>
    Private Sub OpenFileLocation(ByVal path As String)
        Try
            Process.Start("explorer.exe", "/select,""" & path & """")
        Catch ex As Exception
            MessageBox.Show(Me, "Explorer could not be opened: " & ex.Message, "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the folder before starting Explorer on it. A missing or empty folder only produces a
    ''' status message.
    ''' </summary>
    Private Sub OpenFolder(ByVal folder As String)
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then
            SetStatus("Folder not found: " & folder)
            Return
        End If
        Process.Start(New ProcessStartInfo(folder) With {.UseShellExecute = True})
    End Sub

    Private Sub OpenShortcutsFolder()
        ' EnsureShortcutsFolder may create or let the user pick the folder, and returns False if
        ' the user declines.
        If Not EnsureShortcutsFolder() Then
            Return
        End If
        OpenFolder(m_Settings.GetShortcutsFolder())
    End Sub

    ''' <summary>
    ''' Chooses the most useful text to copy. A shortcut's resolved target comes first. A Shortcut
    ''' item without a target falls back to its tooltip. A program with arguments becomes a quoted
    ''' command line, e.g. "C:\A\b.exe" -x. Otherwise the plain path is copied.
    ''' </summary>
    Private Sub CopyPath(ByVal item As DashboardItem)
        Dim text = If(item.ShortcutTarget.Length > 0, item.ShortcutTarget,
            If(item.Kind = ItemKind.Shortcut AndAlso item.ToolTip.Length > 0, item.ToolTip,
                If(item.Arguments.Length > 0, """" & item.Path & """ " & item.Arguments, item.Path)))
        Clipboard.SetText(text)
        SetStatus("Copied: " & text)
    End Sub

    ' Make sure the shortcuts folder exists; offers to create it if missing, or
    ' lets the user pick it when nothing has been configured yet. Returns True
    ' when a folder is usable afterwards.
    Private Function EnsureShortcutsFolder() As Boolean
        ' Three outcomes: the folder exists, a configured but missing folder is created, or an
        ' unset folder is chosen by the user. Only the last two reload and rebuild, because only
        ' they change what is shown.
        Dim folder = m_Settings.GetShortcutsFolder()
        If folder.Length > 0 AndAlso Directory.Exists(folder) Then
            Return True
        End If
        If folder.Length > 0 Then
            If MessageBox.Show(Me, "The shortcuts folder does not exist:" & Environment.NewLine & folder &
                Environment.NewLine & Environment.NewLine & "Create it now?", "RalmeLix",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return False
            End If
            ' After creating the folder, the reload also starts watching it. A drive that is
            ' offline is reported instead of ending the action.
            Try
                Directory.CreateDirectory(folder)
            Catch ex As Exception
                MessageBox.Show(Me, "The shortcuts folder could not be created:" & Environment.NewLine & folder &
                                Environment.NewLine & ex.Message, "RalmeLix",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            ReloadShortcuts()
            RebuildView()
            Return True
        End If
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Choose the folder where your shortcuts are stored. " &
                "Every subfolder becomes a group. Tip: a folder in Synology Drive gives every PC the same links."
            dialog.ShowNewFolderButton = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If
            ' The chosen path is stored before saving. A failed save shows its own message but the
            ' folder is still used for this session.
            m_Settings.ShortcutsFolder = dialog.SelectedPath
        End Using
        SaveSettings()
        ReloadShortcuts()
        RebuildView()
        SetStatus("Shortcuts folder: " & m_Settings.GetShortcutsFolder())
        Return True
    End Function

    ''' <summary>
    ''' Requires a usable shortcuts folder first. A user group passes its own folder as the target,
    ''' while a null or scanned group falls back to the root. An empty return from the dialog means
    ''' nothing was created.
    ''' </summary>
    Private Sub ShowAddDialog(ByVal group As DashboardGroup, ByVal kind As ShortcutKind)
        If Not EnsureShortcutsFolder() Then
            Return
        End If
        Dim targetFolder = If(group IsNot Nothing AndAlso group.IsUserGroup, group.Folder, m_Settings.GetShortcutsFolder())
        Dim createdFile = AddShortcutDialog.Open(Me, m_Settings.GetShortcutsFolder(), targetFolder, kind)
        If createdFile.Length = 0 Then
            Return
        End If
        ReloadShortcuts()
        RebuildView()
        SetStatus("Added: " & createdFile)
    End Sub

    Private Sub CreateGroup()
        If Not EnsureShortcutsFolder() Then
            Return
        End If
        ' The prompt text tells the user that group order follows folder names, e.g. "01 " and "02
        ' " prefixes.
        Dim name = ZenvinorUiTheme.ShowTextPrompt(Me, "New group",
            "Name of the group (a subfolder of the shortcuts folder; start with ""01 "", ""02 "" ... to set the order):",
            String.Empty)
        If String.IsNullOrWhiteSpace(name) Then
            Return
        End If
        ' The name is passed through SafeFileName, so the folder name can differ from what was
        ' typed. The existence check uses that cleaned name.
        Dim folder = Path.Combine(m_Settings.GetShortcutsFolder(), ShortcutFiles.SafeFileName(name))
        ' An existing group is not an error: the user gets a status message and nothing is
        ' changed.
        If Directory.Exists(folder) Then
            SetStatus("The group exists already: " & folder)
            Return
        End If
        Try
            Directory.CreateDirectory(folder)
        Catch ex As Exception
            MessageBox.Show(Me, "The group could not be created:" & Environment.NewLine & folder &
                            Environment.NewLine & ex.Message, "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ReloadShortcuts()
        RebuildView()
        SetStatus("Group added: " & folder)
    End Sub

    ''' <summary>
    ''' Renames the group's folder in place, under the same parent. Blank input or an unchanged name
    ''' does nothing. A clash with an existing folder makes Directory.Move throw, and the error is
    ''' shown.
    ''' </summary>
    Private Sub RenameGroup(ByVal group As DashboardGroup)
        Dim oldName = Path.GetFileName(group.Folder)
        Dim newName = ZenvinorUiTheme.ShowTextPrompt(Me, "Rename group",
            "New name of the group (folder " & oldName & "):", oldName)
        If String.IsNullOrWhiteSpace(newName) OrElse newName = oldName Then
            Return
        End If
        Dim newFolder = Path.Combine(Path.GetDirectoryName(group.Folder), ShortcutFiles.SafeFileName(newName))
        Try
            Directory.Move(group.Folder, newFolder)
        Catch ex As Exception
            MessageBox.Show(Me, "The group could not be renamed:" & Environment.NewLine &
                            group.Folder & " -> " & newFolder & Environment.NewLine & ex.Message,
                            "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ReloadShortcuts()
        RebuildView()
        SetStatus("Group renamed: " & newFolder)
    End Sub

    Private Sub DeleteGroup(ByVal group As DashboardGroup)
        ' The text depends on the group: a non-empty group mentions its shortcut count, an empty
        ' one only the folder.
        Dim message = "Delete the group '" & group.Title & "'?" & Environment.NewLine & Environment.NewLine &
                      "The folder " & group.Folder & If(group.Items.Count > 0,
                      " and its " & group.Items.Count.ToString() &
                      " shortcut(s) go", " goes") &
                      " to the Recycle Bin. Programs and files that the shortcuts point to are not deleted."
        ' Button2 makes No the default, so pressing Enter does not delete.
        If MessageBox.Show(Me, message, "RalmeLix", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Try
            ' The VB FileIO helper sends the folder to the Recycle Bin instead of deleting it.
            ' Error dialogs from the shell still appear.
            FileIO.FileSystem.DeleteDirectory(group.Folder, FileIO.UIOption.OnlyErrorDialogs,
                                              FileIO.RecycleOption.SendToRecycleBin)
        Catch ex As Exception
            MessageBox.Show(Me, "The group could not be deleted:" & Environment.NewLine &
                            group.Folder & Environment.NewLine & ex.Message, "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ReloadShortcuts()
        RebuildView()
        SetStatus("Group moved to the Recycle Bin: " & group.Folder)
    End Sub

    ''' <summary>
    ''' Only tiles in user groups can be renamed; the guard also covers F2 on scanned tiles. A link
    ''' is renamed without its extension, e.g. "Notes.lnk" is offered as "Notes" and "Notes 2"
    ''' becomes "Notes 2.lnk". A plain file is edited with its full name, extension included.
    ''' </summary>
    Private Sub RenameShortcut(ByVal tile As DashboardTile)
        If tile Is Nothing OrElse Not tile.Group.IsUserGroup Then
            Return
        End If
        Dim oldPath = tile.Item.Path
        Dim isFolder = tile.Item.Kind = ItemKind.Folder
        Dim extension = If(isFolder, String.Empty, Path.GetExtension(oldPath))
        Dim isLink = extension.Equals(".lnk", StringComparison.OrdinalIgnoreCase) OrElse
                     extension.Equals(".url", StringComparison.OrdinalIgnoreCase)
        Dim oldName = If(isLink, Path.GetFileNameWithoutExtension(oldPath), Path.GetFileName(oldPath))
        Dim newName = ZenvinorUiTheme.ShowTextPrompt(Me, "Rename", "New name:", oldName)
        If String.IsNullOrWhiteSpace(newName) OrElse newName = oldName Then
            Return
        End If
        ' The extension is re-added only for links. For a plain file or a folder, the cleaned new
        ' name is used exactly as typed.
        Dim newPath = Path.Combine(Path.GetDirectoryName(oldPath),
            ShortcutFiles.SafeFileName(newName) & If(isLink, extension, String.Empty))
        Try
            If isFolder Then
                Directory.Move(oldPath, newPath)
            Else
                File.Move(oldPath, newPath)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Could not rename:" & Environment.NewLine & oldPath & " -> " & newPath &
                            Environment.NewLine & ex.Message, "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ReloadShortcuts()
        RebuildView()
        SetStatus("Renamed: " & newPath)
    End Sub

    ''' <summary>
    ''' Sends a user-group item to the Recycle Bin after a confirmation that explains what goes. A
    ''' folder takes its contents along, a .lnk or .url removes only the link, and any other file is
    ''' the stored file itself.
    ''' </summary>
    Private Sub DeleteShortcut(ByVal tile As DashboardTile)
        If tile Is Nothing OrElse Not tile.Group.IsUserGroup Then
            Return
        End If
        Dim shortcutPath = tile.Item.Path
        ' Lower-cased so the .lnk and .url checks below ignore case.
        Dim extension = Path.GetExtension(shortcutPath).ToLowerInvariant()
        Dim explanation As String
        If tile.Item.Kind = ItemKind.Folder Then
            explanation = "This is a folder inside the shortcuts folder; the folder and everything in it go to the Recycle Bin."
        ElseIf extension = ".lnk" OrElse extension = ".url" Then
            explanation = "Only the shortcut goes to the Recycle Bin; the program, file or web page it points to is not touched."
        Else
            explanation = "This is the file itself (it is stored in the shortcuts folder); it goes to the Recycle Bin."
        End If
        If MessageBox.Show(Me, "Delete '" & tile.Item.Title & "'?" & Environment.NewLine & Environment.NewLine &
                           explanation & Environment.NewLine & shortcutPath, "RalmeLix",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Try
            If tile.Item.Kind = ItemKind.Folder Then
                FileIO.FileSystem.DeleteDirectory(shortcutPath, FileIO.UIOption.OnlyErrorDialogs,
                                                  FileIO.RecycleOption.SendToRecycleBin)
            Else
                FileIO.FileSystem.DeleteFile(shortcutPath, FileIO.UIOption.OnlyErrorDialogs,
                                             FileIO.RecycleOption.SendToRecycleBin)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Could not delete:" & Environment.NewLine & shortcutPath & Environment.NewLine & ex.Message,
                            "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ReloadShortcuts()
        RebuildView()
        SetStatus("Moved to the Recycle Bin: " & shortcutPath)
    End Sub

    ''' <summary>
    ''' Several files can be picked at once; InstallPackages handles each of them in turn.
    ''' </summary>
    Private Sub BrowseAndInstall()
        Using dialog As New OpenFileDialog()
            dialog.Title = "Install ZenviNor program package"
            dialog.Filter = "ZenviNor packages, licensed EPLAN modules and activations " &
                            "(*.zip;*.kds;*.signed)|*.zip;*.kds;*.signed|All files (*.*)|*.*"
            dialog.Multiselect = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                InstallPackages(dialog.FileNames)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends each file to one of three installers by its extension: .signed goes to the activation
    ''' install, .kds or a module zip to the module install, and anything else is analysed as a
    ''' program or script package. Files are handled one by one, and a failed or declined file does
    ''' not stop the rest. The scans run once at the end, if anything was installed.
    ''' </summary>
    Private Sub InstallPackages(ByVal zips As IEnumerable(Of String))
        Dim installRoot = m_Settings.GetInstallFolder()
        Dim installedAny = False
        For Each zip As String In zips
            If zip.EndsWith(".signed", StringComparison.OrdinalIgnoreCase) Then
                If InstallActivationFile(zip) Then
                    installedAny = True
                End If
                Continue For
            End If
            If zip.EndsWith(".kds", StringComparison.OrdinalIgnoreCase) OrElse
               (zip.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) AndAlso PackageInstaller.IsModuleZip(zip)) Then
                If InstallModulePackage(zip) Then
                    installedAny = True
                End If
                Continue For
            End If
            Dim packages As List(Of PackageInstaller.PackageInfo)
            Dim isScript As Boolean
            Dim details, question As String
            Try
                ' Analyze reads the package before any change. A package it rejects is reported
                ' and skipped.
                packages = PackageInstaller.Analyze(zip, installRoot)
            Catch ex As Exception
                MessageBox.Show(Me, "This package cannot be installed:" & Environment.NewLine & zip &
                                Environment.NewLine & Environment.NewLine & ex.Message,
                                "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Continue For
            End Try
            ' One zip has to be all scripts or all programs, because the two go to different roots
            ' with different rules. A mix is refused.
            isScript = packages.Any(Function(package) package.IsScript)
            If isScript AndAlso packages.Any(Function(package) Not package.IsScript) Then
                MessageBox.Show(Me, "This package cannot be installed:" & Environment.NewLine & zip &
                                Environment.NewLine & Environment.NewLine &
                                "It contains programs as well as EPLAN scripts; install them from separate zips.",
                                "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Continue For
            End If
            ' One entry per package: name and version, then "replaces" with the installed version,
            ' a note that an existing folder is updated, or "new", and the target folder on a
            ' second line.
            details = String.Join(Environment.NewLine, packages.Select(Function(package) "- " & package.Program & " " & package.Version &
                (If(package.InstalledVersion.Length > 0, "   (replaces " & package.InstalledVersion & ")",
                 If(package.ExistingFolder, "   (new; the folder exists already: its files are updated, your settings stay)",
                    "   (new)")) & Environment.NewLine &
                "   " & package.TargetFolder)))
            If isScript Then
                ' EPLAN scripts go to the user's %APPDATA%: no administrator
                ' rights, nothing is deleted, settings in the folder are kept.
                question = "Install the EPLAN script(s) from " & Path.GetFileName(zip) & " for you?" & Environment.NewLine &
                    Environment.NewLine & details & Environment.NewLine & Environment.NewLine &
                    "A script runs inside EPLAN: only install packages you got from ZenviNor. Nothing is deleted; " &
                    "files that are replaced are kept in " & Path.Combine(PackageInstaller.DefaultScriptRoot(), "_Previous") & "." &
                    Environment.NewLine & Environment.NewLine &
                    "Afterwards load the script in EPLAN: Utilities > Scripts > Load " &
                    "(click its tile to copy the path). Already loaded? Unload it first."
            Else
                question = "Install from " & Path.GetFileName(zip) & "?" & Environment.NewLine &
                    Environment.NewLine & details & Environment.NewLine & Environment.NewLine &
                    "Close these programs first when they run; a Windows service or scheduled task of the program must be stopped. " &
                    "The version before is kept in " & Path.Combine(installRoot, "_Previous") & "." &
                    If(PackageInstaller.CanWrite(installRoot), String.Empty,
                       Environment.NewLine & Environment.NewLine & "Windows asks for administrator rights to write to " & installRoot & ".")
            End If
            If MessageBox.Show(Me, question, "RalmeLix",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Continue For
            End If
            Cursor = Cursors.WaitCursor
            SetStatus("Installing " & Path.GetFileName(zip) & "...")
            ' Refresh repaints the status label now; the install that follows blocks the UI thread
            ' until it is done.
            m_StatusLabel.Refresh()
            Try
                ' Scripts go to the default script root. Programs go through Run with "/install"
                ' into the configured install root.
                Dim messages = If(isScript, PackageInstaller.InstallScripts(zip, PackageInstaller.DefaultScriptRoot()),
                                            PackageInstaller.Run("/install", zip, installRoot))
                installedAny = True
                SetStatus("Installed: " & String.Join("; ", messages))
                ' Runs only after a successful install, so the dashboard's own shortcut is pointed
                ' at the newly installed copy.
                InstallDashboardShortcuts(packages)
            Catch ex As OperationCanceledException
                ' A cancel is reported in the status bar only, without an error dialog.
                SetStatus(ex.Message)
            Catch ex As Exception
                MessageBox.Show(Me, "The installation failed; the installed version (if any) is unchanged." &
                                Environment.NewLine & Environment.NewLine & ex.Message,
                                "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
                SetStatus("Installation failed: " & Path.GetFileName(zip))
            Finally
                Cursor = Cursors.Default
            End Try
        Next
        If installedAny Then
            ScanProgramsAndEplan()
            RebuildView()
        End If
    End Sub

    ' Install a ZenviNor EPLAN module (zip or .kds file) together with its
    ' activation into the module root. The signature and the license are
    ' checked by the ZenviNor Licensed Loader at the next EPLAN start.
    Private Function InstallModulePackage(ByVal packagePath As String) As Boolean
        Dim moduleRoot = PackageInstaller.DefaultModuleRoot()
        Dim isZip = packagePath.EndsWith(".zip", StringComparison.OrdinalIgnoreCase)
        Dim staging As String = Nothing
        Dim package As PackageInstaller.ModuleInfo
        Try
            package = If(isZip, PackageInstaller.ReadModuleZip(packagePath, moduleRoot, staging),
                                PackageInstaller.ReadModule(packagePath, moduleRoot))
        Catch ex As Exception
            PackageInstaller.DeleteStaging(staging, moduleRoot)
            MessageBox.Show(Me, "This file cannot be installed as a ZenviNor module:" & Environment.NewLine &
                            Path.GetFileName(packagePath) & Environment.NewLine & Environment.NewLine & ex.Message &
                            Environment.NewLine & Environment.NewLine &
                            "Ask ZenviNor for the module zip (module and activation in one file).",
                            "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
        Try
            ' An empty MachineId means the module is not bound to one computer. A non-empty one
            ' has to equal this computer's id, ignoring case.
            If package.MachineId.Length > 0 AndAlso Not String.Equals(package.MachineId, MachineInfo.GetMachineId(), StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show(Me, package.Program & " was made for another computer and cannot run on this one." & Environment.NewLine &
                                Environment.NewLine &
                                "Send your Machine ID to ZenviNor: Machine & Loader... > Send by mail. ZenviNor then sends the module for this computer.",
                                "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Dim activationText As String
            ' The cases are checked in order: no activation, an activation for another version, an
            ' expired activation, a valid one. The user can still install in the first three
            ' cases; the text only explains what is missing.
            If package.Activation Is Nothing Then
                activationText = If(isZip, "No activation in this zip: ask ZenviNor for a new module zip.",
                                           "Activation: not in this file. ZenviNor sends it with the module " &
                                           "(module zip) or as a .signed file; drop that on the Dashboard too.")
            ElseIf Not package.ActivationMatchesModule Then
                activationText = "The activation in this zip belongs to another version of the module: ask ZenviNor " &
                                 "for a new module zip."
            ElseIf package.Activation.IsExpired Then
                activationText = "The activation in this zip expired on " & package.Activation.ExpiresText & ": " &
                                 "ask ZenviNor for a new activation."
            Else
                activationText = "Activation included, valid until " & package.Activation.ExpiresText & "."
            End If
            Dim question = "Install " & package.Program & " " & package.Version & " for you?" &
                If(package.InstalledVersion.Length > 0, "   (replaces " & package.InstalledVersion & ")", String.Empty) &
                Environment.NewLine & Environment.NewLine &
                "Licensed to " & If(package.Licensee.Length > 0, package.Licensee, "?") & ", license " & package.Expires & "." &
                Environment.NewLine & activationText & Environment.NewLine & Environment.NewLine &
                "Then start EPLAN (or in EPLAN: ZenviNor Tools > Licenses > Manage > Sync scripts): the ZenviNor Licensed Loader " &
                "checks the module and adds its button to the ZenviNor Tools tab."
            If MessageBox.Show(Me, question, "RalmeLix", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return False
            End If
            Cursor = Cursors.WaitCursor
            Try
                ' InstallModule's result is followed by the number of activation files that went
                ' with the module, when there are any.
                SetStatus("Installed: " & PackageInstaller.InstallModule(package.SourceFile, moduleRoot, package.StatusFiles) &
                          If(package.StatusFiles.Count > 0, ", with " & package.StatusFiles.Count.ToString() & " activation file(s)", String.Empty) &
                          " - the Licensed Loader loads it at the next EPLAN start (or Manage > Sync scripts).")
                Return True
            Catch ex As Exception
                MessageBox.Show(Me, "The installation failed; the installed version (if any) is unchanged." &
                                Environment.NewLine & Environment.NewLine & ex.Message,
                                "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
                SetStatus("Installation failed: " & Path.GetFileName(packagePath))
                Return False
            Finally
                Cursor = Cursors.Default
            End Try
        Finally
            PackageInstaller.DeleteStaging(staging, moduleRoot)
        End Try
    End Function

    ''' <summary>
    ''' Copies a .signed file into the module root. A failure is shown with its message; the file is
    ''' skipped and False is returned.
    ''' </summary>
    Private Function InstallActivationFile(ByVal signedPath As String) As Boolean
        Try
            SetStatus(PackageInstaller.InstallStatusFile(signedPath, PackageInstaller.DefaultModuleRoot()) &
                      " - the Licensed Loader imports it at the next EPLAN start (or Manage > Sync scripts).")
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only items with an InstalledFolder can be uninstalled. There are three kinds: a module
    ''' folder inside the scripts, a plain script, and a program. Each gets its own warning and its
    ''' own PackageInstaller call.
    ''' </summary>
    Private Sub UninstallProgram(ByVal item As DashboardItem)
        If item Is Nothing OrElse item.InstalledFolder.Length = 0 Then
            Return
        End If
        Dim isScript = item.Kind = ItemKind.Script
        ' A script counts as a module only if IsModuleFolder recognises its folder.
        Dim isModule = isScript AndAlso PackageInstaller.IsModuleFolder(item.InstalledFolder)
        Dim message As String
        If isModule Then
            ' A licensed EPLAN module: its .kds is deleted and the Loader takes
            ' its license out of EPLAN at the next start.
            message = "Uninstall the licensed EPLAN module " & item.Title & " (" & item.Detail & ")?" & Environment.NewLine &
                Environment.NewLine & "The .kds in " & item.InstalledFolder & " is deleted. " &
                "The ZenviNor Licensed Loader unloads its license from EPLAN at the next EPLAN start " &
                "(or Manage > Sync scripts). Keep the .kds you received if you want to install it again."
        ElseIf isScript Then
            ' An EPLAN script lives in the user's %APPDATA%: only the files the
            ' dashboard installed go, everything else in the folder (the user's
            ' own files, settings) is kept. The script must be unloaded in EPLAN
            ' itself, not from the dashboard.
            message = "Uninstall the EPLAN script " & item.Title & " (" & item.Detail & ")?" & Environment.NewLine &
                Environment.NewLine & "The files the dashboard installed in " & item.InstalledFolder & " are deleted. " &
                "Your settings in that folder are kept." & Environment.NewLine & Environment.NewLine &
                "Unload the script in EPLAN first (Utilities > Scripts > Unload)."
        Else
            ' The version kept in <install folder>\_Previous goes as well.
            message = "Uninstall " & item.Title & " (" & item.Detail & ")?" & Environment.NewLine & Environment.NewLine &
                "The folder " & item.InstalledFolder & " and its previous version in _Previous are deleted." & Environment.NewLine &
                "Settings, licenses and data of the program (in %APPDATA% / %PROGRAMDATA%) are kept." & Environment.NewLine & Environment.NewLine &
                "Did the program install a Windows service or scheduled task? Remove it first in the program itself."
        End If
        If MessageBox.Show(Me, message, "RalmeLix", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Cursor = Cursors.WaitCursor
        Try
            Dim messages As List(Of String)
            If isModule Then
                messages = PackageInstaller.UninstallModule(item.InstalledFolder, PackageInstaller.DefaultModuleRoot())
            ElseIf isScript Then
                messages = PackageInstaller.UninstallScript(item.InstalledFolder, PackageInstaller.DefaultScriptRoot())
            Else
                ' Programs are removed through Run with "/uninstall". The parent folder is passed
                ' as the install root.
                messages = PackageInstaller.Run("/uninstall", item.InstalledFolder, Path.GetDirectoryName(item.InstalledFolder))
            End If
            SetStatus(String.Join("; ", messages))
        Catch ex As OperationCanceledException
            SetStatus(ex.Message)
        Catch ex As Exception
            MessageBox.Show(Me, "Uninstall failed; nothing was removed." & Environment.NewLine &
                            Environment.NewLine & ex.Message, "RalmeLix",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
        ' Rescans even after a cancel or failure, so the tiles match what is actually on disk.
        ScanProgramsAndEplan()
        RebuildView()
    End Sub

    ' Dropping files anywhere on the window: a ZenviNor package (.zip, .kds or
    ' .signed) is installed; other files and links become shortcuts in the
    ' folder of the group under the drop point.
    Private Sub PrepareDropTarget(ByVal control As Control)
        ' Drop events go to the control under the pointer, so every header, tile, label and filler
        ' needs its own handlers for a drop to work anywhere on the panel.
        control.AllowDrop = True
        AddHandler control.DragEnter, AddressOf DropDragEnter
        AddHandler control.DragDrop, AddressOf DropDragDrop
    End Sub

    Private Sub DropDragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Accepts file drops and http(s) links. Anything else shows the no-drop cursor.
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop) OrElse GetDroppedUrl(e.Data).Length > 0,
                      DragDropEffects.Copy Or DragDropEffects.Link, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' Sorts dropped items into existing .zip, .kds and .signed files, which are installed, and
    ''' everything else, which becomes shortcuts in the group under the drop point. When nothing was
    ''' dropped as files, a dropped http(s) link becomes a web link.
    ''' </summary>
    Private Sub DropDragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim files() As String = If(e.Data.GetDataPresent(DataFormats.FileDrop),
                                   DirectCast(e.Data.GetData(DataFormats.FileDrop), String()), New String() {})
        Dim packages() As String = files.Where(Function(path) (path.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) OrElse
            path.EndsWith(".kds", StringComparison.OrdinalIgnoreCase) OrElse path.EndsWith(".signed", StringComparison.OrdinalIgnoreCase)) AndAlso File.Exists(path)).ToArray()
        If packages.Length > 0 Then
            ' The installation handling (confirmation, waiting cursor, rebuild)
            ' runs once the pointer has been released and this handler returns.
            BeginInvoke(Sub() InstallPackages(packages))
            ' When every dropped file is a package there is nothing left to add as a shortcut.
            If packages.Length = files.Length Then
                Return
            End If
        End If
        If Not EnsureShortcutsFolder() Then
            Return
        End If
        ' DragEventArgs gives screen coordinates; FindDropFolder converts them when the drop lands
        ' on the panel itself.
        Dim dropFolder = FindDropFolder(DirectCast(sender, Control), New Point(e.X, e.Y))
        Dim copied As New List(Of String)()
        Try
            If files.Length > 0 Then
                ' A dropped shortcut (.lnk or .url) is copied as is, so no
                ' shortcut points at another shortcut.
                For Each droppedFile As String In files.Except(packages)
                    Dim extension = Path.GetExtension(droppedFile).ToLowerInvariant()
                    If (extension = ".lnk" OrElse extension = ".url") AndAlso File.Exists(droppedFile) Then
                        ' UniquePath gives a free name in the target folder, so copying a link
                        ' never overwrites an existing one.
                        Dim copy = ShortcutFiles.UniquePath(dropFolder, Path.GetFileNameWithoutExtension(droppedFile), extension)
                        File.Copy(droppedFile, copy)
                        copied.Add(copy)
                    Else
                        ' A dropped file is never copied into the collection:
                        ' that would double the data. Only a shortcut is made,
                        ' the file or folder stays where it is.
                        Dim name = If(Directory.Exists(droppedFile),
                                      Path.GetFileName(droppedFile.TrimEnd("\"c)),
                                      Path.GetFileNameWithoutExtension(droppedFile))
                        ' A dropped drive root such as E:\ can produce an empty name. The trimmed
                        ' path is used as the name instead.
                        If String.IsNullOrEmpty(name) Then
                            name = droppedFile.TrimEnd("\"c)
                        End If
                        copied.Add(ShortcutFiles.CreateLink(dropFolder, name, droppedFile, String.Empty))
                    End If
                Next
            Else
                ' No files were dropped, so the data must have been a link; DropDragEnter accepts
                ' nothing else.
                Dim url = GetDroppedUrl(e.Data)
                Dim name = ZenvinorUiTheme.ShowTextPrompt(Me, "Add web link", "Name of the link to " & url & ":",
                                              AddShortcutDialog.SuggestName(url, ShortcutKind.WebLink))
                If String.IsNullOrWhiteSpace(name) Then
                    Return
                End If
                copied.Add(ShortcutFiles.CreateWebLink(dropFolder, name, url))
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "The shortcut could not be added to " & dropFolder & ":" & Environment.NewLine &
                            ex.Message, "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Items created before an error still count, so a partly failed drop still reloads and
        ' shows them.
        If copied.Count = 0 Then
            Return
        End If
        ReloadShortcuts()
        RebuildView()
        SetStatus($"Added {copied.Count} shortcut(s) to {dropFolder}")
    End Sub

    ' A link dragged from the address bar of a browser arrives as a "URL"
    ' format, or as plain text when the full address is selected explicitly;
    ' only http(s) addresses are accepted.
    Private Shared Function GetDroppedUrl(ByVal data As IDataObject) As String
        For Each format As String In {"UniformResourceLocatorW", DataFormats.UnicodeText, DataFormats.Text}
            If Not data.GetDataPresent(format) Then
                Continue For
            End If
            Dim raw As Object = data.GetData(format)
            Dim text As String = String.Empty
            If TypeOf raw Is String Then
                text = DirectCast(raw, String)
            ElseIf TypeOf raw Is MemoryStream Then
                text = Encoding.Unicode.GetString(DirectCast(raw, MemoryStream).ToArray())
            End If
            text = text.Split(New Char() {ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            If text IsNot Nothing AndAlso
               (text.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                text.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                Return text.Trim()
            End If
        Next
        Return String.Empty
    End Function

    ' The group under the drop point: the group of a dropped-on tile or row,
    ' the group whose row is last at or above the pointer, otherwise the shortcuts folder.
    Private Function FindDropFolder(ByVal target As Control, ByVal screenPoint As Point) As String
        Dim group As DashboardGroup = Nothing
        If TypeOf target Is DashboardTile Then
            group = DirectCast(target, DashboardTile).Group
        ElseIf TypeOf target.Tag Is DashboardGroup Then
            group = DirectCast(target.Tag, DashboardGroup)
        Else
            Dim pointer = m_GroupsPanel.PointToClient(screenPoint)
            For Each row In m_Rows
                If row.Visible AndAlso row.Top <= pointer.Y Then
                    group = DirectCast(row.Tag, DashboardGroup)
                End If
            Next
        End If
        If group IsNot Nothing AndAlso group.IsUserGroup Then
            Return group.Folder
        End If
        Return m_Settings.GetShortcutsFolder()
    End Function

    ''' <summary>
    ''' A release outside the tile is ignored, so pressing on a tile and dragging off it starts
    ''' nothing.
    ''' </summary>
    Private Sub TileMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tile = DirectCast(sender, DashboardTile)
        If Not tile.ClientRectangle.Contains(e.Location) Then
            Return
        End If
        If e.Button = MouseButtons.Right Then
            ShowTileMenu(tile, e.Location)
        ElseIf e.Button = MouseButtons.Left AndAlso m_Settings.SingleClickStart Then
            ' A single click starts the tile; a double-click may arrive as two
            ' MouseUp events too, so it is filtered out.
            If tile Is m_LastClickStartTile AndAlso
               (DateTime.Now - m_LastClickStartTime).TotalMilliseconds < SystemInformation.DoubleClickTime Then
                Return
            End If
            m_LastClickStartTile = tile
            m_LastClickStartTime = DateTime.Now
            OpenItem(tile.Item, False)
        End If
    End Sub

    ''' <summary>
    ''' Double-click starts an item only when single-click start is off. Otherwise TileMouseUp has
    ''' already started it.
    ''' </summary>
    Private Sub TileMouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tile = DirectCast(sender, DashboardTile)
        If Not m_Settings.SingleClickStart AndAlso e.Button = MouseButtons.Left AndAlso tile.ClientRectangle.Contains(e.Location) Then
            OpenItem(tile.Item, False)
        End If
    End Sub

    ''' <summary>
    ''' Adjusts the tile menu to the tile before showing it: "Run as administrator" is enabled only
    ''' for .exe, .lnk, .bat and .cmd. Rename and delete appear only in user groups, Uninstall only
    ''' for installed items, and the help item only when a PDF is found.
    ''' </summary>
    Private Sub ShowTileMenu(ByVal tile As DashboardTile, ByVal location As Point)
        m_MenuTile = tile
        Dim extension = Path.GetExtension(tile.Item.Path).ToLowerInvariant()
        ' Folders and web links cannot run as administrator.
        m_AdminMenuItem.Enabled = extension = ".exe" OrElse extension = ".lnk" OrElse extension = ".bat" OrElse extension = ".cmd"
        m_RenameMenuItem.Visible = tile.Group.IsUserGroup
        m_DeleteMenuItem.Visible = tile.Group.IsUserGroup
        m_UninstallMenuItem.Visible = tile.Item.InstalledFolder.Length > 0
        ' A tile whose program ships a PDF manual offers it.
        m_HelpPdfMenuItem.Visible = FindHelpPdf(tile.Item).Length > 0
        m_TileMenu.Show(tile, location)
    End Sub

    ' The PDF manual of the tile's program. The manual is in the program folder
    ' and is named USER_MANUAL.pdf; as a fallback a PDF with a name like a
    ' manual, help, handleiding or guide is accepted. An empty string means: none.
    Private Shared Function FindHelpPdf(ByVal item As DashboardItem) As String
        Try
            Dim target = If(item.ShortcutTarget.Length > 0, item.ShortcutTarget, item.Path)
            If target.Length = 0 OrElse target.Contains("://") OrElse Not File.Exists(target) Then
                Return String.Empty
            End If
            Dim folder = Path.GetDirectoryName(target)
            Dim manual = Path.Combine(folder, "USER_MANUAL.pdf")
            If File.Exists(manual) Then
                Return manual
            End If
            For Each pdf In Directory.GetFiles(folder, "*.pdf")
                Dim name = Path.GetFileNameWithoutExtension(pdf).ToLowerInvariant()
                If name.Contains("manual") OrElse name.Contains("help") OrElse name.Contains("handleiding") OrElse name.Contains("guide") Then
                    Return pdf
                End If
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
        End Try
        Return String.Empty
    End Function

    ' The manual of the dashboard itself: USER_MANUAL.pdf next to the running
    ' executable; it needs no license and no internet.
    Private Shared Function GetDashboardManualPath() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "USER_MANUAL.pdf")
    End Function

    ''' <summary>
    ''' Used by both the tile and group menus. A missing path gets an information message instead of
    ''' an attempt to open it.
    ''' </summary>
    Private Sub OpenPdf(ByVal pdfPath As String)
        If String.IsNullOrEmpty(pdfPath) OrElse Not File.Exists(pdfPath) Then
            MessageBox.Show(Me, "No PDF manual was found." &
                If(String.IsNullOrEmpty(pdfPath), String.Empty, Environment.NewLine & pdfPath),
                "Help", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' The PDF opens in the default PDF viewer of this computer.
            Process.Start(New ProcessStartInfo(pdfPath) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, "The PDF could not be opened (is a PDF viewer installed?)." & Environment.NewLine &
                            pdfPath & Environment.NewLine & ex.Message, "Help",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Enter, Delete, F2 and the menu keys are handled and swallowed; any other key passes on.
    ''' Delete and F2 on scanned tiles reach guards that do nothing. The Apps key and Shift+F10 open
    ''' the menu at the tile's centre.
    ''' </summary>
    Private Sub TileKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim tile = DirectCast(sender, DashboardTile)
        If e.KeyCode = Keys.Enter Then
            OpenItem(tile.Item, False)
        ElseIf e.KeyCode = Keys.Delete Then
            DeleteShortcut(tile)
        ElseIf e.KeyCode = Keys.F2 Then
            RenameShortcut(tile)
        ElseIf e.KeyCode = Keys.Apps OrElse (e.Shift AndAlso e.KeyCode = Keys.F10) Then
            ShowTileMenu(tile, New Point(tile.Width \ 2, tile.Height \ 2))
        Else
            Return
        End If
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' A left click on a header folds or unfolds its group. A left click on an empty-group label
    ''' does nothing, and a right click on either opens the group menu.
    ''' </summary>
    Private Sub RowMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim row = DirectCast(sender, Control)
        Dim group = DirectCast(row.Tag, DashboardGroup)
        If Not row.ClientRectangle.Contains(e.Location) Then
            Return
        End If
        If e.Button = MouseButtons.Left AndAlso m_HeaderRows.Contains(row) Then
            ToggleGroup(group)
            Return
        End If
        If e.Button = MouseButtons.Right Then
            ShowGroupMenu(group, row, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' The same lookup as FindDropFolder: the last visible row with its top at or above the click
    ''' picks the group. A click above the first row finds no group and shows no menu.
    ''' </summary>
    Private Sub GroupsPanelMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then
            Return
        End If
        Dim group As DashboardGroup = Nothing
        For Each row In m_Rows
            If row.Visible AndAlso row.Top <= e.Y Then
                group = DirectCast(row.Tag, DashboardGroup)
            End If
        Next
        If group IsNot Nothing Then
            ShowGroupMenu(group, m_GroupsPanel, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Shows the group menu for one group. User-group items, including "Open all" with its
    ''' non-script count, appear only for user groups. Rename and delete are also hidden for the
    ''' root folder. The fold item names the action that a click will do.
    ''' </summary>
    Private Sub ShowGroupMenu(ByVal group As DashboardGroup, ByVal control As Control, ByVal location As Point)
        m_MenuGroup = group
        Dim isUserGroup = group.IsUserGroup
        Dim isRootGroup = isUserGroup AndAlso
            String.Equals(group.Folder.TrimEnd("\"c), m_Settings.GetShortcutsFolder().TrimEnd("\"c),
                          StringComparison.OrdinalIgnoreCase)
        ' "Open all" starts every file, program, folder and link of a user group.
        Dim openableItemCount = group.Items.Where(Function(item) item.Kind <> ItemKind.Script).Count()
        m_OpenAllMenuItem.Text = "Open all (" & openableItemCount.ToString() & ")"
        m_OpenAllMenuItem.Visible = isUserGroup
        m_OpenAllMenuItem.Enabled = openableItemCount > 0
        m_OpenAllSeparator.Visible = isUserGroup
        m_AddHereMenuItem.Visible = isUserGroup
        m_OpenFolderMenuItem.Visible = isUserGroup
        m_UserGroupSeparator.Visible = isUserGroup
        ' The root folder is the shortcuts folder itself: it may not be renamed
        ' or deleted from here.
        m_NewGroupMenuItem.Visible = isUserGroup
        m_RenameGroupMenuItem.Visible = isUserGroup AndAlso Not isRootGroup
        m_DeleteGroupMenuItem.Visible = isUserGroup AndAlso Not isRootGroup
        m_ToggleGroupMenuItem.Text = If(m_Settings.IsCollapsed(GetGroupKey(group)), "Unfold this group", "Fold this group")
        ' The PDF manual of the dashboard itself is offered when it is present.
        m_DashboardManualMenuItem.Visible = File.Exists(GetDashboardManualPath())
        m_DashboardManualSeparator.Visible = m_DashboardManualMenuItem.Visible
        m_GroupMenu.Show(control, location)
    End Sub

    ''' <summary>
    ''' The first visible tile follows m_Tiles order, which is the order tiles were built in. Enter
    ''' starts it, and Down moves focus to it for keyboard navigation.
    ''' </summary>
    Private Sub SearchKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim firstTile = m_Tiles.FirstOrDefault(Function(tile) tile.Visible)
        If e.KeyCode = Keys.Enter AndAlso firstTile IsNot Nothing Then
            OpenItem(firstTile.Item, False)
        ElseIf e.KeyCode = Keys.Down AndAlso firstTile IsNot Nothing Then
            firstTile.Focus()
        Else
            Return
        End If
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' KeyPreview lets the form see these keys before the focused control. Escape first clears a
    ''' search and closes the window only when the search box is already empty.
    ''' </summary>
    Private Sub FormKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.F1 Then
            ShowLocalHelp()
        ElseIf e.KeyCode = Keys.F5 Then
            ReloadAll()
        ElseIf e.Control AndAlso e.KeyCode = Keys.F Then
            m_SearchBox.Focus()
            m_SearchBox.SelectAll()
        ElseIf e.Control AndAlso e.KeyCode = Keys.N Then
            ShowAddDialog(Nothing, ShortcutKind.FileOrProgram)
        ElseIf e.Control AndAlso e.KeyCode = Keys.L Then
            ShowAddDialog(Nothing, ShortcutKind.WebLink)
        ElseIf e.KeyCode = Keys.Escape Then
            If m_SearchBox.Text.Length > 0 Then
                m_SearchBox.Clear()
            Else
                Close()
            End If
        Else
            Return
        End If
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Prefers the PDF manual next to the executable. If it is missing or fails to open, the
    ''' built-in text from GetHelpText is shown instead.
    ''' </summary>
    Private Sub ShowLocalHelp()
        Dim manual = GetDashboardManualPath()
        If File.Exists(manual) Then
            Try
                ' The PDF opens in the default PDF viewer of this computer.
                Process.Start(New ProcessStartInfo(manual) With {.UseShellExecute = True})
                SetStatus("Manual opened: " & manual)
                Return
            Catch ex As Exception
                SetStatus("The PDF manual could not be opened (" & ex.Message & "); the built-in help is shown instead.")
            End Try
        End If
        ZenviNorLifecycle.ProductLifecycle.ShowHelp(Me, "RalmeLix", GetRunningVersion(), GetHelpText())
    End Sub

    Private Sub CheckForUpdates()
        ZenviNorLifecycle.ProductLifecycle.ShowUpdates(Me, "Dashboard", GetRunningVersion())
    End Sub

    ''' <summary>
    ''' Major.minor.build, the same form as shown in the header's version label.
    ''' </summary>
    Private Shared Function GetRunningVersion() As String
        Return GetType(DashboardForm).Assembly.GetName().Version.ToString(3)
    End Function

    ''' <summary>
    ''' Sections are separated by empty strings, which become blank lines. The settings file path is
    ''' added at runtime, so the troubleshooting line shows the real location.
    ''' </summary>
    Private Shared Function GetHelpText() As String
        Return String.Join(Environment.NewLine, {
            "Purpose",
            "RalmeLix starts installed ZenviNor programs, detected EPLAN versions and your own shortcuts. It is free and does not require a license.",
            "",
            "Programs and shortcuts",
            "Double-click a tile (or select it and press Enter) to start it, like icons on the Windows desktop; a single click only selects it. Prefer one click? Settings... > Start a tile with: Single click. Use Search (Ctrl+F) to filter names, versions and paths; Enter opens the first match. Refresh (F5) rescans programs, EPLAN installations and shortcuts. Add and organize personal links in the configured shortcuts folder; subfolders become groups.",
            "Click a group name to fold or unfold the group; the Dashboard remembers it. Right-click a group name for Fold / Unfold all groups, and in your own groups Open all: it opens every file, program, folder and link of that group after one confirmation. A search also finds tiles in folded groups.",
            "",
            "Install or update a program",
            "Drop a ZenviNor package ZIP on this window or choose Install program... and select the ZIP. Review the product, version and target folder, then confirm before installation. The installer keeps a previous version for rollback. Close the target program before updating it.",
            "Programs are installed for you only in %LOCALAPPDATA%\Programs\ZenviNor, without administrator rights (Settings... > Install folder changes this). Programs still in C:\Program Files\ZenviNor from an older Dashboard show 'old folder': the Dashboard setup moves them, or right-click > Uninstall removes them (with administrator rights).",
            "The Dashboard cannot replace its own running installation. To update it, extract the new ZIP elsewhere, start that copy, install the ZIP to the fixed destination, then close the temporary copy and reopen the installed Dashboard.",
            "",
            "EPLAN scripts",
            "ZenviNor EPLAN script ZIPs (such as Change Project Language or Quick Properties) are installed the same way, but only for you, in %APPDATA%\ZenviNor\<script>, without administrator rights. Nothing is deleted: your settings in that folder stay, and replaced files are kept in %APPDATA%\ZenviNor\_Previous. Click a script tile to show the script and copy its path, then load it in EPLAN with Utilities > Scripts > Load (unload an older copy first). Right-click > Uninstall removes only the files the Dashboard installed.",
            "Paid ZenviNor EPLAN scripts come as a module zip from ZenviNor: the signed .kds together with its activation (.signed). Drop the zip on this window (or Install program...): the Dashboard copies both for you to %APPDATA%\ZenviNor\Modules\<program> and shows the module in the EPLAN scripts group. The ZenviNor Licensed Loader imports the activation, checks the signature and the license and loads the module into EPLAN at the next EPLAN start, or right away with ZenviNor Tools > Licenses > Manage > Sync scripts. A loose .kds can be dropped too, and a renewed activation (.signed) from ZenviNor as well; the tile turns amber when the activation has expired. A newer .kds replaces the installed one; right-click > Uninstall removes it and the Loader then unloads its license.",
            "",
            "Machine & Loader",
            "Machine & Loader... (next to Search) shows the company name (Settings), your Windows user, the computer name and the Machine ID that ZenviNor needs for a license bound to this computer. Copy puts them on the clipboard; Send by mail opens a new mail in your own mail program to the address in Settings > License requests to (default licensing@vendor.example), with contact@vendor.example in CC. Nothing is sent until you click Send there.",
            "The window also shows the ZenviNor Licensed Loader (LicensedLoader.vb), which comes with the Dashboard. Copy its path and load it once per EPLAN version with Utilities > Scripts > Load; it then loads your Dashboard scripts and licensed modules at every EPLAN start. A Dashboard update updates the Loader at the same path.",
            "",
            "Settings and files",
            "Settings and shortcuts are stored outside installed program folders. Choose Settings... to configure shortcuts, program/EPLAN search folders and the installation folder. Use Open shortcuts folder to edit links in Explorer.",
            "",
            "Updates",
            "Check for updates is a manual check only. Online hosting is not configured for this installation, so this action reports that state; it does not mean the Dashboard is up to date. No download or installation happens without explicit confirmation. Until a host is configured, install signed release ZIPs through Install program... or drag and drop.",
            "",
            "Troubleshooting",
            "If a tile is missing, choose Refresh and verify the configured search folders. If a package is refused, confirm that it is a ZenviNor release ZIP and that the program is closed. Settings are in " & DashboardSettings.GetSettingsFile() & "."})
    End Function

    ''' <summary>
    ''' Rescans programs on activation at most once every 30 seconds, and never before the first
    ''' load. The view is rebuilt only when Signature changes, so an unchanged scan causes no
    ''' flicker.
    ''' </summary>
    Private Sub FormActivated(ByVal sender As Object, ByVal e As EventArgs)
        ' Scanning the latest release folders touches disk I/O (UNC). Only do
        ' that when the last scan is at least 30 seconds old: no scan (and
        ' flicker) when switching back via Alt+Tab immediately.
        If m_LastProgramScan = DateTime.MinValue OrElse (DateTime.Now - m_LastProgramScan).TotalSeconds < 30 Then
            Return
        End If
        Dim before = Signature()
        ScanProgramsAndEplan()
        If Signature() <> before Then
            RebuildView()
            SetStatus("New version(s) found: the tiles start the latest release.")
        End If
    End Sub

    ''' <summary>
    ''' One string describing the scanned groups: "path#arguments#detail" for each item, joined by
    ''' "|". A new release, a changed version or a removed item changes it. User shortcuts are left
    ''' out because the folder watcher covers them.
    ''' </summary>
    Private Function Signature() As String
        Return String.Join("|", {m_ProgramGroup, m_ScriptGroup, m_EplanGroup}.Where(Function(group) group IsNot Nothing) _
            .SelectMany(Function(group) group.Items).Select(Function(item) item.Path & "#" & item.Arguments & "#" & item.Detail))
    End Function

    ''' <summary>
    ''' Applies the checkbox to the window at once, and saves only when the value differs from the
    ''' stored one.
    ''' </summary>
    Private Sub TopMostChanged(ByVal sender As Object, ByVal e As EventArgs)
        TopMost = m_TopMostCheck.Checked
        ' Remember the preference only when it really changed: at startup the
        ' checkbox is filled from the existing value and is not rewritten.
        If m_Settings.AlwaysOnTop <> m_TopMostCheck.Checked Then
            m_Settings.AlwaysOnTop = m_TopMostCheck.Checked
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' The dialog returns a separate settings object, or Nothing on cancel. The current window
    ''' bounds are copied into it, and it is saved before it replaces m_Settings, so a failed save
    ''' leaves the old settings active. A full ReloadAll follows, since folders may have changed.
    ''' </summary>
    Private Sub ShowSettings()
        Dim changedSettings = SettingsDialog.Open(Me, m_Settings)
        If changedSettings Is Nothing Then
            Return
        End If
        changedSettings.WindowBounds = m_Settings.WindowBounds
        If Not SaveSettings(changedSettings) Then
            Return
        End If
        m_Settings = changedSettings
        UpdateWindowTitle()
        TopMost = m_Settings.AlwaysOnTop
        m_TopMostCheck.Checked = m_Settings.AlwaysOnTop
        ReloadAll()
        SetStatus("Settings saved: " & DashboardSettings.GetSettingsFile())
    End Sub

    ''' <summary>
    ''' Saves the given settings, or m_Settings when none is given. Errors are shown to the user and
    ''' turned into False.
    ''' </summary>
    Private Function SaveSettings(Optional ByVal settings As DashboardSettings = Nothing) As Boolean
        Try
            If settings Is Nothing Then
                settings = m_Settings
            End If
            settings.Save()
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, "The settings could not be saved:" & Environment.NewLine &
                            DashboardSettings.GetSettingsFile() & Environment.NewLine & ex.Message,
                            "RalmeLix", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub FormClosingHandler(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' When the window is maximised or minimised, RestoreBounds gives the normal size, so the
        ' saved value is the size to restore to.
        Dim bounds = If(WindowState = FormWindowState.Normal, Me.Bounds, RestoreBounds)
        ' Written as "x,y,width,height", the format ApplySavedBounds reads back.
        m_Settings.WindowBounds = String.Format("{0},{1},{2},{3}", bounds.X, bounds.Y, bounds.Width, bounds.Height)
        SaveSettings()
        If m_Watcher IsNot Nothing Then
            m_Watcher.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Each message gets the current time as a prefix, e.g. "14:05:09  Added: ...".
    ''' </summary>
    Private Sub SetStatus(ByVal text As String)
        m_StatusLabel.Text = DateTime.Now.ToString("HH:mm:ss") & "  " & text
    End Sub
End Class
End Namespace
