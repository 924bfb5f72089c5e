' Builds the Projects tab of the settings form and the toolbar above its activity log, wiring the
' form's shared controls (project list, log box, splitter, count label, log level combo) to
' handlers defined elsewhere in the class. BuildProjectsPanel styles the list and log, wraps each
' in a one-pixel border frame, adds the action buttons and context menu, and places the list and
' log in a horizontal split. It calls BuildLogToolbar while filling the lower pane. Docked
' controls are added with the Fill control first, because WinForms lays out later-added controls
' first and the Fill control takes whatever space remains.
Partial Public Class SettingsForm
    Inherits Form

#Region "Project list"

    ''' <summary>The Projects tab: the project list with its action buttons on top and the
    ''' activity log as a resizable split below</summary>
    Private Function BuildProjectsPanel() As Panel
        ' Container returned to the caller. Its Fill split is added before the Top-docked buttons
        ' and section label so it gets the remaining height.
        Dim tab As New Panel()

        ' The activity log and its border frame
        With m_LogBox
            .Multiline = True
            .ReadOnly = True
            ' With wrapping off and both scrollbars on, long log lines stay on one line and are
            ' reached by scrolling horizontally.
            .WordWrap = False
            .DetectUrls = False
            .ScrollBars = RichTextBoxScrollBars.Both
            .BorderStyle = BorderStyle.None
            .BackColor = ZenvinorUiTheme.InputBackColor
            .ForeColor = ZenvinorUiTheme.TextColor
            ' A fixed-width font keeps log columns aligned from line to line.
            .Font = New Font("Consolas", 9.0F)
            .Dock = DockStyle.Fill
        End With
        Dim logFrame As New Panel()
        logFrame.Dock = DockStyle.Fill
        ' The one-pixel padding lets the frame's border-colored background show as a thin outline
        ' around the borderless log box.
        logFrame.Padding = New Padding(1)
        logFrame.BackColor = ZenvinorUiTheme.BorderLineColor
        logFrame.Controls.Add(m_LogBox)

        ' The project list with its thin border frame
        ZenvinorUiTheme.PrepareListView(m_ProjectList)
        With m_ProjectList
            .Dock = DockStyle.Fill
            .MultiSelect = True
            .AllowDrop = True
            .ShowItemToolTips = True
            .Columns.Add("Project", 155)
            .Columns.Add("EPLAN", 72)
            .Columns.Add("Users", 140)
            .Columns.Add("Backup status", 200)
            .Columns.Add("Last backup", 120)
            .Columns.Add("Schedule", 160)
            .Columns.Add("Project file", 80)
            ' The comparer receives the form instance rather than only the list.
            .ListViewItemSorter = New ProjectListComparer(Me)
            ' These draw events take effect only when the list is owner-drawn.
            AddHandler .DrawColumnHeader, AddressOf ListDrawColumnHeader
            AddHandler .DrawItem, AddressOf ListDrawItem
            AddHandler .DrawSubItem, AddressOf ListDrawSubItem
            AddHandler .ColumnClick, AddressOf ListColumnClick
            ' The last column is fitted to the list width whenever the list is resized
            AddHandler .Resize, Sub() FitLastColumn()
            AddHandler .KeyDown, AddressOf ListKeyDown
            AddHandler .DragEnter, AddressOf ListDragEnter
            AddHandler .DragDrop, AddressOf ListDragDrop
        End With
        Dim listMenu As New ContextMenuStrip()
        listMenu.Items.Add("Add project...", Nothing, Sub() AddProjects())
        listMenu.Items.Add("Add all projects in folder...", Nothing, Sub() AddProjectsFromFolder())
        listMenu.Items.Add("Search computer for projects...", Nothing, Sub() SearchComputer())
        listMenu.Items.Add("Project schedule...", Nothing, Sub() EditProjectSchedule())
        ' Items.Add returns a ToolStripItem, so a cast is needed to set ShortcutKeyDisplayString.
        ' That property only shows "Del" in the menu; the actual key press is handled by
        ' ListKeyDown.
        CType(listMenu.Items.Add("Remove", Nothing, Sub() RemoveSelectedProjects()), ToolStripMenuItem).ShortcutKeyDisplayString = "Del"
        ' The False argument is the same one the toolbar button passes at the later CheckUsersNow
        ' call.
        CType(listMenu.Items.Add("Check users now", Nothing, Sub() CheckUsersNow(False)), ToolStripMenuItem).ShortcutKeyDisplayString = "F5"
        listMenu.Items.Add(New ToolStripSeparator())
        listMenu.Items.Add("Open project folder", Nothing, Sub() OpenSelectedProjectFolder())
        listMenu.Items.Add("Open backup folder", Nothing, Sub() OpenSelectedBackupFolder())
        ZenvinorUiTheme.StyleMenu(listMenu)
        m_ProjectList.ContextMenuStrip = listMenu
        Dim listFrame As New Panel()
        listFrame.Dock = DockStyle.Fill
        listFrame.Padding = New Padding(1)
        listFrame.BackColor = ZenvinorUiTheme.BorderLineColor
        listFrame.Controls.Add(m_ProjectList)

        ' The action buttons on top; project list and log are resizable below
        Dim buttons As New FlowLayoutPanel()
        buttons.Dock = DockStyle.Top
        buttons.Height = 40
        buttons.WrapContents = False
        buttons.Padding = New Padding(0, 2, 0, 0)
        Dim addButton As Button = ZenvinorUiTheme.CreateButton("Add project...", False)
        addButton.Margin = New Padding(0, 2, 0, 2)
        AddHandler addButton.Click, Sub() AddProjects()
        Dim addFolderButton As Button = ZenvinorUiTheme.CreateButton("Add folder...", False)
        AddHandler addFolderButton.Click, Sub() AddProjectsFromFolder()
        Dim searchButton As Button = ZenvinorUiTheme.CreateButton("Search PC...", False)
        AddHandler searchButton.Click, Sub() SearchComputer()
        Dim removeButton As Button = ZenvinorUiTheme.CreateButton("Remove", False)
        AddHandler removeButton.Click, Sub() RemoveSelectedProjects()
        Dim checkButton As Button = ZenvinorUiTheme.CreateButton("Check users now", False)
        AddHandler checkButton.Click, Sub() CheckUsersNow(False)
        m_ToolTip.SetToolTip(addButton, "Add EPLAN project files of every type: .elk, .ell (revision), .elr (completed), .els (filed-off), .elp / .elx (zipped), .ela (archived); you can also drop them on the list. Mapped drive letters are converted to \\server\share paths.")
        m_ToolTip.SetToolTip(addFolderButton, "Search a folder and all its subfolders for EPLAN projects of every type (*.elk, *.ell, *.elr, *.els, *.elp, *.elx, *.ela) and tick the ones to add; the folder path can be typed or pasted")
        m_ToolTip.SetToolTip(searchButton, "Search this computer: whole drives for EPLAN projects (local disks ticked; cloud, network and USB drives optional) and tick the ones to add")
        m_ToolTip.SetToolTip(removeButton, "Remove the selected projects from the nightly backup (Del); nothing is deleted on disk")
        m_ToolTip.SetToolTip(checkButton, "Check now whether an EPLAN session still has each project open (F5). The window also does this automatically every 5 minutes (not during a backup run); the service checks by itself before each backup.")
        ' Together with the schedule button added later, this method puts six buttons into
        ' m_ActionButtons.
        m_ActionButtons.AddRange(New Button() {addButton, addFolderButton, searchButton, removeButton, checkButton})

        ' The project count after the action buttons
        m_CountLabel.AutoSize = True
        m_CountLabel.ForeColor = ZenvinorUiTheme.MutedTextColor
        ' The top margin of 9 brings the label text down level with the button captions instead of
        ' the top of the row.
        m_CountLabel.Margin = New Padding(14, 9, 0, 0)

        buttons.Controls.Add(addButton)
        buttons.Controls.Add(addFolderButton)
        buttons.Controls.Add(searchButton)
        buttons.Controls.Add(removeButton)
        buttons.Controls.Add(checkButton)
        ' The schedule button goes after the other five, so it appears last in the row ahead of
        ' the count label.
        Dim scheduleButton As Button = ZenvinorUiTheme.CreateButton("Schedule...", False)
        AddHandler scheduleButton.Click, Sub() EditProjectSchedule()
        m_ToolTip.SetToolTip(scheduleButton, "Set days, time and repeat interval for the selected project, or inherit the default schedule")
        m_ActionButtons.Add(scheduleButton)
        buttons.Controls.Add(scheduleButton)
        ' Button widths fit their texts, measured with TextRenderer.MeasureText
        For Each actionButton As Button In buttons.Controls.OfType(Of Button)()
            ' Each width is the measured caption plus 26 pixels for padding and borders; a caption
            ' measuring 80 px gives a 106 px button. The count label is not a Button, so it is
            ' skipped, and it is added only after this loop anyway.
            actionButton.Width = TextRenderer.MeasureText(actionButton.Text, actionButton.Font).Width + 26
        Next

        ' Added last so the flow layout places the count to the right of every button.
        buttons.Controls.Add(m_CountLabel)

        ' The project list on top, the splitter between, the activity log below
        With m_ProjectSplit
            .Dock = DockStyle.Fill
            .Orientation = Orientation.Horizontal
            .SplitterWidth = 8
            .BackColor = ZenvinorUiTheme.PanelBackColor
            .Panel1.BackColor = ZenvinorUiTheme.WindowBackColor
            .Panel2.BackColor = ZenvinorUiTheme.WindowBackColor
            ' Small gap between the list and the splitter
            .Panel1.Padding = New Padding(0, 0, 0, 4)
            ' Neither pane can be dragged below 90 pixels, so the list and the log both stay
            ' visible.
            .Panel1MinSize = 90
            .Panel2MinSize = 90
            .Panel1.Controls.Add(listFrame)
            ' The log frame is added first so it fills the space left below the toolbar, progress
            ' panel and "Activity" label added after it.
            .Panel2.Controls.Add(logFrame)
            .Panel2.Controls.Add(BuildLogToolbar())
            .Panel2.Controls.Add(BuildProgressPanel())
            .Panel2.Controls.Add(ZenvinorUiTheme.CreateSectionLabel("Activity"))
            m_ToolTip.SetToolTip(m_ProjectSplit, "Drag to divide the height between the project list and the activity log")
            ' After moving the splitter, keyboard focus goes back to the project list
            AddHandler .SplitterMoved, Sub() Me.ActiveControl = m_ProjectList
        End With

        ' The order here matters: the "Projects" label, added last, is laid out first at the very
        ' top, the buttons go below it, and the split fills the rest.
        tab.Controls.Add(m_ProjectSplit)
        tab.Controls.Add(buttons)
        tab.Controls.Add(ZenvinorUiTheme.CreateSectionLabel("Projects"))

        Return tab
    End Function

#End Region

#Region "Log display"

    ''' <summary>The toolbar above the activity log: the log level selector and the legend
    ''' explaining the colors</summary>
    Private Function BuildLogToolbar() As FlowLayoutPanel
        Dim toolbar As New FlowLayoutPanel()
        toolbar.Dock = DockStyle.Top
        toolbar.Height = 34
        toolbar.WrapContents = False
        toolbar.Padding = New Padding(0, 2, 0, 0)

        Dim levelLabel As New Label()
        levelLabel.Text = "Log level"
        levelLabel.AutoSize = True
        levelLabel.ForeColor = ZenvinorUiTheme.TextColor
        levelLabel.Margin = New Padding(0, 7, 6, 0)
        ' DropDownList allows picking only one of the listed levels, never free text.
        m_LogLevelCombo.DropDownStyle = ComboBoxStyle.DropDownList
        m_LogLevelCombo.Width = 160
        m_LogLevelCombo.Margin = New Padding(0, 2, 16, 0)
        ' The level texts are added in order, so a combo index equals a level index; LoadLogLevel
        ' must return an index inside this range, otherwise setting SelectedIndex throws.
        m_LogLevelCombo.Items.AddRange(ActivityLog.LevelTexts)
        ZenvinorUiTheme.StyleInput(m_LogLevelCombo)
        ' The saved level is applied before the handler is attached, so restoring it does not fire
        ' LogLevelChanged.
        m_LogLevelCombo.SelectedIndex = LoadLogLevel()
        AddHandler m_LogLevelCombo.SelectedIndexChanged, Sub() LogLevelChanged()
        m_ToolTip.SetToolTip(m_LogLevelCombo, "Which activity lines are shown: Errors only, Warnings and errors, Normal (also progress and results) or Detailed (also file checks, command lines and heartbeats). The log files always contain everything.")

        toolbar.Controls.Add(levelLabel)
        toolbar.Controls.Add(m_LogLevelCombo)

        ' Each legend entry holds the color (Item1), the short name (Item2) and the tooltip
        ' explaining it (Item3).
        For Each entry As Tuple(Of Color, String, String) In ActivityLog.GetLegend()
            Dim swatch As New Label()
            ' ForeColor colors the whole label, so the square and the name both show the entry's
            ' log color.
            swatch.Text = "■ " & entry.Item2
            swatch.AutoSize = True
            swatch.ForeColor = entry.Item1
            swatch.Margin = New Padding(0, 7, 12, 0)
            m_ToolTip.SetToolTip(swatch, entry.Item3)
            toolbar.Controls.Add(swatch)
        Next

        Return toolbar
    End Function

#End Region

End Class
