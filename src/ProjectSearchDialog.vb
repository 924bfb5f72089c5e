' Searches for EPLAN projects on a background task and lets the user tick which found ones to
' return. The roots come either from the caller (folder mode) or from the drives ticked in the
' dialog (drive mode, when roots is Nothing). StartSearch runs ProjectSearch.Find on the thread
' pool, and a timer on the UI thread polls the shared progress object and the task. When the task
' finishes, ShowResults fills the result list and switches to results mode, where PrimaryClick
' copies the ticked paths into SelectedProjects and closes with OK. TimerTick reads m_Search, so
' StartSearch must run before the timer starts.
Imports System.Threading
Partial Public NotInheritable Class ProjectSearchDialog
    Inherits Form

    ' A scan dialog that searches drives for EPLAN projects and lets
    ' the user tick the ones to add to the backup list.
    ' Two modes: choosing which drives to search, and reviewing the results.
    ' The scan runs on a background task so the dialog stays responsive and
    ' can be stopped early; the found projects stay in the list either way.

    Private ReadOnly m_Existing As HashSet(Of String)
    ''' <summary>
    ''' Used only to colour and extend the selection label in UpdateSelection; PrimaryClick never
    ''' checks it, so going over the limit does not block adding.
    ''' </summary>
    Private ReadOnly m_MaxProjects As Integer
    ''' <summary>
    ''' Nothing selects drive mode; this is checked throughout to pick titles, button text,
    ''' pre-ticking and the retry behaviour after a failure.
    ''' </summary>
    Private ReadOnly m_Roots As List(Of String)

    ''' <summary>
    ''' Written by the background search and read by TimerTick on the UI thread; the same instance
    ''' is reused for every search.
    ''' </summary>
    Private ReadOnly m_Progress As New ProjectSearch.Progress()
    Private m_Cancel As CancellationTokenSource
    ''' <summary>
    ''' Nothing until the first StartSearch; IsSearching and TimerTick depend on that.
    ''' </summary>
    Private m_Search As Task(Of ProjectSearch.Result)
    ''' <summary>
    ''' Switches PrimaryClick between starting a search and returning the ticked projects.
    ''' </summary>
    Private m_ShowingResults As Boolean

    'Reading results
    Public ReadOnly Property SelectedProjects As New List(Of String)
    ''' <summary>
    ''' Set by ShowResults; it stays Nothing if the search fails or never ran.
    ''' </summary>
    Public Property LastResult As ProjectSearch.Result
    Public Property AlreadyListed As Integer
    Public Property SearchedRoots As String = String.Empty

    Public Sub New(roots As List(Of String),
                   existingProjects As IEnumerable(Of String),
                   maxProjects As Integer)
        m_Roots = roots
        ' Case-insensitive, so "C:\P\a.elk" and "c:\p\A.ELK" count as the same listed project.
        m_Existing = New HashSet(Of String)(existingProjects, StringComparer.OrdinalIgnoreCase)
        m_MaxProjects = maxProjects

        ZenvinorUiTheme.ApplyDialogBase(Me,
          If(roots Is Nothing, "Search computer for EPLAN projects", "Search folder for EPLAN projects"), 900, 640)

        ' Layout ----------------------------------------------------------
        Dim layout = New TableLayoutPanel() With {
          .Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(20, 12, 20, 8)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim description = ZenvinorUiTheme.CreateMutedLabel(
          If(roots Is Nothing,
             "Tick the drives to search. Local disks are ticked; cloud " &
             "(Google Drive, ...), network and USB drives can be slow. " &
             "Skipped: Windows system folders, the recycle bin, EPLAN .edb " &
             "database folders and links. OneDrive folders are searched.",
             "Searching " & String.Join("; ", roots) & " and all its " &
             "subfolders. Skipped: EPLAN .edb database folders and links."))
        description.Dock = DockStyle.Fill : description.AutoEllipsis = False
        m_ProgressLabel = ZenvinorUiTheme.CreateMutedLabel(String.Empty)
        m_ProgressLabel.Dock = DockStyle.Fill
        m_ProgressLabel.TextAlign = ContentAlignment.MiddleLeft
        m_ProgressLabel.AutoEllipsis = True
        For Each listBox In {m_DriveList, m_ResultList}
            listBox.Dock = DockStyle.Fill : listBox.CheckOnClick = True
            listBox.IntegralHeight = False : listBox.HorizontalScrollbar = True
            listBox.BorderStyle = BorderStyle.FixedSingle
            listBox.BackColor = ZenvinorUiTheme.InputBackColor
            listBox.ForeColor = ZenvinorUiTheme.TextColor
        Next
        m_SelectAllButton = ZenvinorUiTheme.CreateButton("Select all", False)
        m_SelectNoneButton = ZenvinorUiTheme.CreateButton("Select none", False)
        m_StopButton = ZenvinorUiTheme.CreateButton("Stop", False)
        m_SelectionLabel = ZenvinorUiTheme.CreateMutedLabel(String.Empty)
        m_SelectionLabel.AutoSize = True
        m_SelectionLabel.Margin = New Padding(12, 9, 0, 0)
        Dim bottomRow = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
        bottomRow.Controls.AddRange({m_SelectAllButton, m_SelectNoneButton, m_StopButton, m_SelectionLabel})

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        layout.Controls.Add(description, 0, 0)
        ' In folder mode the drive list is still added to row 1 but with zero height and hidden,
        ' so the progress label, results and bottom row keep rows 2, 3 and 4 in both modes.
        If roots Is Nothing Then
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0F))
            layout.Controls.Add(m_DriveList, 0, 1)
            ' Each drive starts ticked or unticked according to its own SelectedByDefault flag.
            For Each drive In ProjectSearch.GetDrives()
                m_DriveList.Items.Add(drive, drive.SelectedByDefault)
            Next
        Else
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0.0F))
            m_DriveList.Visible = False : layout.Controls.Add(m_DriveList, 0, 1)
        End If
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layout.Controls.Add(m_ProgressLabel, 0, 2)
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.Controls.Add(m_ResultList, 0, 3)
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        layout.Controls.Add(bottomRow, 0, 4)
        layout.RowCount = 5
        Dim cancelButton = ZenvinorUiTheme.CreateButton("Cancel", False)
        cancelButton.DialogResult = DialogResult.Cancel
        m_PrimaryButton = ZenvinorUiTheme.CreateButton(If(roots Is Nothing, "Search", "Add selected"), True)
        m_PrimaryButton.Width = 140
        Controls.Add(layout)
        Controls.Add(ZenvinorUiTheme.CreateFooter({cancelButton, m_PrimaryButton}))
        ' Enter runs PrimaryClick and Escape closes the dialog with Cancel.
        AcceptButton = m_PrimaryButton : CancelButton = cancelButton

        ' Tooltips shared by the bottom row and the primary action ---------
        Dim rowTips = New ToolTip()
        rowTips.SetToolTip(m_StopButton, "Stop searching; the projects found so far are shown")
        rowTips.SetToolTip(m_SelectAllButton, "Tick every found project")
        rowTips.SetToolTip(m_SelectNoneButton, "Untick every found project")
        rowTips.SetToolTip(m_PrimaryButton, If(roots Is Nothing,
            "Search the ticked drives (Enter)",
            "Add the ticked projects to the list (Enter); click Save afterwards"))

        ' Events ----------------------------------------------------------
        AddHandler m_PrimaryButton.Click, AddressOf PrimaryClick
        AddHandler m_StopButton.Click, Sub(sender, e) StopSearch()
        AddHandler m_SelectAllButton.Click, Sub(sender, e) SetAllChecked(True)
        AddHandler m_SelectNoneButton.Click, Sub(sender, e) SetAllChecked(False)
        ' ItemCheck fires before the check state changes, so UpdateSelection is queued with
        ' BeginInvoke to read CheckedItems after the change has taken effect.
        AddHandler m_ResultList.ItemCheck, Sub(sender, e) BeginInvoke(New Action(AddressOf UpdateSelection))
        AddHandler m_Timer.Tick, AddressOf TimerTick
        ' Closing the dialog cancels a running scan so it does not keep going after the dialog is
        ' gone.
        AddHandler FormClosing, Sub(sender, e) StopSearch()

        ' In folder mode the search starts only once the dialog is visible, so the user sees the
        ' progress label from the start.
        AddHandler Shown, Sub(sender, e)
                              If m_Roots IsNot Nothing Then StartSearch(m_Roots)
                          End Sub

        ' Starts in search mode, with the result list and select buttons disabled until
        ' ShowResults switches over.
        ShowResultsMode(False)
        m_ProgressLabel.Text = If(roots Is Nothing, "Tick the drives and click Search.", String.Empty)
    End Sub

    Public ReadOnly Property IsSearching As Boolean
        Get
            ' False before the first search and after the task ends in any way, whether it
            ' completed, faulted or was cancelled.
            Return m_Search IsNot Nothing AndAlso Not m_Search.IsCompleted
        End Get
    End Property

    Private Sub PrimaryClick(sender As Object, e As EventArgs)
        If m_ShowingResults Then
            SelectedProjects.Clear()
            ' The result items are the path strings added in ShowResults.
            SelectedProjects.AddRange(
              m_ResultList.CheckedItems.Cast(Of Object)().Select(Function(item) CStr(item)))
            ' With nothing ticked the dialog stays open and only the hint changes.
            If SelectedProjects.Count = 0 Then
                m_ProgressLabel.Text = "Tick the projects to add first, or click Cancel."
                Return
            End If
            DialogResult = DialogResult.OK
            Return
        End If
        ' Reached only in drive mode before results exist; each ticked DriveChoice contributes its
        ' Root.
        Dim roots = m_DriveList.CheckedItems.Cast(Of ProjectSearch.DriveChoice)().
          Select(Function(drive) drive.Root).ToList()
        If roots.Count = 0 Then
            m_ProgressLabel.Text = "Tick at least one drive."
            m_ProgressLabel.ForeColor = ZenvinorUiTheme.WarningColor
            Return
        End If
        StartSearch(roots)
    End Sub

    Public Sub StartSearch(roots As List(Of String))
        ' Ignores a second start while a scan is running, so only one task and token source are
        ' live at a time.
        If IsSearching Then Return
        SearchedRoots = String.Join("; ", roots)
        m_DriveList.Enabled = False : m_PrimaryButton.Enabled = False
        m_StopButton.Visible = True : m_StopButton.Enabled = True
        m_ProgressLabel.ForeColor = ZenvinorUiTheme.TextColor
        m_ProgressLabel.Text = "Searching..."
        UseWaitCursor = True
        m_Cancel = New CancellationTokenSource()
        ' The lambda captures these locals instead of reading the form's fields from the worker
        ' thread.
        Dim token = m_Cancel.Token
        Dim progress = m_Progress
        m_Search = Task.Run(Function() ProjectSearch.Find(roots, token, progress))
        ' From here TimerTick is the only code that touches controls for this search; the task
        ' reports only through progress and its result.
        m_Timer.Start()
    End Sub

    ' Stops a running scan; the projects found so far then show up like
    ' results, ready to be added.
    Public Sub StopSearch()
        ' Cancel only requests a stop; the partial result appears when TimerTick next sees the
        ' task completed.
        If m_Cancel IsNot Nothing AndAlso IsSearching Then m_Cancel.Cancel()
    End Sub

    Private Sub TimerTick(sender As Object, e As EventArgs)
        ' The timer can still tick after the form is disposed, so it stops itself instead of
        ' touching freed controls.
        If IsDisposed Then
            m_Timer.Stop()
            Return
        End If
        If Not m_Search.IsCompleted Then
            ' For example, FoldersChecked 12345 and ProjectsFound 3 show as "Searching... 12,345
            ' folders checked, 3 project(s) found" (with an English culture), followed by the
            ' current folder.
            m_ProgressLabel.Text = String.Format(
              "Searching... {0:N0} folders checked, {1} project(s) found   {2}",
              m_Progress.FoldersChecked, m_Progress.ProjectsFound, m_Progress.CurrentFolder)
            Return
        End If
        m_Timer.Stop() : UseWaitCursor = False
        If m_Search.IsFaulted Then
            ' GetBaseException unwraps the task's AggregateException to the innermost error for a
            ' readable message.
            m_ProgressLabel.Text = "The search failed: " & m_Search.Exception.GetBaseException().Message
            m_ProgressLabel.ForeColor = ZenvinorUiTheme.ErrorColor
            ' Only drive mode lets the user retry with other drives; in folder mode the only way
            ' out is Cancel.
            m_PrimaryButton.Enabled = (m_Roots Is Nothing)
            m_DriveList.Enabled = True : m_StopButton.Visible = False
            Return
        End If
        ShowResults(m_Search.Result)
    End Sub

    Public Sub ShowResults(result As ProjectSearch.Result)
        LastResult = result
        ' Each path is converted from a mapped drive letter to its UNC form, then duplicates are
        ' removed ignoring case, so a project reached through both forms is counted once.
        Dim fromResult = result.Found.Select(Function(projectFile) UncPath.FromMappedDrive(projectFile)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' Leave out every found project that is already in the list.
        Dim newProjects = fromResult.Where(Function(projectFile) Not m_Existing.Contains(projectFile)).ToList()
        ' For example, 10 distinct found paths of which 3 are already listed leave 7 new projects
        ' and set AlreadyListed to 3; only new ones are shown.
        AlreadyListed = fromResult.Count - newProjects.Count
        m_ResultList.BeginUpdate()
        m_ResultList.Items.Clear()
        For Each projectFile In newProjects
            ' A manual search pre-selects the newly found projects for adding;
            ' a whole-computer search leaves them to be handpicked.
            m_ResultList.Items.Add(projectFile, m_Roots IsNot Nothing)
        Next
        m_ResultList.EndUpdate()
        ' The count includes projects already in the list, matching the "already in the list"
        ' suffix added below.
        Dim summary = String.Format("{0}: {1} project(s) found in {2:N0} folders",
          If(result.Cancelled, "Stopped", "Done"), fromResult.Count, result.FoldersChecked)
        If AlreadyListed > 0 Then summary &= String.Format(", {0} already in the list", AlreadyListed)
        If result.SkippedFolders > 0 Then summary &= String.Format(", {0} folder(s) skipped (no access)", result.SkippedFolders)
        m_ProgressLabel.Text = summary &
          If(newProjects.Count = 0, ". No new projects to add.",
             If(m_Roots Is Nothing,
                ". Tick the projects to add (EPLAN sample and macro projects are usually not needed).",
                ". Tick the projects to add."))
        m_ProgressLabel.ForeColor = If(result.Cancelled, ZenvinorUiTheme.WarningColor, ZenvinorUiTheme.TextColor)
        ' With no new projects the primary button stays disabled, leaving Cancel as the only way
        ' out.
        m_PrimaryButton.Text = "Add selected" : m_PrimaryButton.Enabled = (newProjects.Count > 0)
        ShowResultsMode(True) : UpdateSelection()
    End Sub

    Private Sub ShowResultsMode(showing As Boolean)
        m_ShowingResults = showing
        ' Stop stays visible only while a scan is running outside results mode.
        m_StopButton.Visible = Not showing AndAlso IsSearching
        m_SelectAllButton.Enabled = showing : m_SelectNoneButton.Enabled = showing : m_ResultList.Enabled = showing
    End Sub

    Private Sub SetAllChecked(value As Boolean)
        ' Each SetItemChecked raises ItemCheck and queues its own UpdateSelection; the direct call
        ' below updates the label at once.
        For index = 0 To m_ResultList.Items.Count - 1
            m_ResultList.SetItemChecked(index, value)
        Next
        UpdateSelection()
    End Sub

    Private Sub UpdateSelection()
        ' Before results exist there is nothing to count, and queued calls may arrive after
        ' disposal.
        If IsDisposed OrElse Not m_ShowingResults Then Return
        ' Counts the existing projects plus the ticked ones; for example, 48 listed, 5 ticked and
        ' a limit of 50 give 53, which adds the license warning and turns the label to the warning
        ' colour.
        Dim total = m_Existing.Count + m_ResultList.CheckedItems.Count
        m_SelectionLabel.Text = String.Format("{0} of {1} selected", m_ResultList.CheckedItems.Count, m_ResultList.Items.Count) &
          If(total > m_MaxProjects, String.Format("   -   {0} projects in the list, license allows {1}", total, m_MaxProjects), String.Empty)
        m_SelectionLabel.ForeColor = If(total > m_MaxProjects, ZenvinorUiTheme.WarningColor, ZenvinorUiTheme.MutedTextColor)
    End Sub
End Class
