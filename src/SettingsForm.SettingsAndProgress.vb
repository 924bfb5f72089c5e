' Builds two parts of the settings form and keeps the project list's status column current.
' BuildSettingsTable lays out a three-column TableLayoutPanel row by row through AddSectionRow and
' AddFieldRow, which share the m_NextRow counter. It also wires control events to
' UpdateDependentFields, UpdateNextRun, RefreshProjectVersions and the recipient helpers, so
' dependent fields follow each change. BuildProgressPanel stacks a text line above a progress bar
' row. On each OnProgressTick the logs and progress are refreshed first; RefreshBackupStatus then
' maps every stored ProjectRunStatus to a text and colour, and repaints the list only when a cell
' actually changed.
Imports System.Globalization

Partial Public Class SettingsForm
    Inherits Form

#Region "Settings"


    ''' <summary>
    ''' Columns are a 128-pixel caption column, a field column taking all remaining width, and a
    ''' 40-pixel column. The rows after them pass either a small button or Nothing as the fourth
    ''' AddFieldRow argument.
    ''' </summary>
    Private Function BuildSettingsTable() As TableLayoutPanel
        Dim table = New TableLayoutPanel With {
            .ColumnCount = 3
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 128))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40))
        table.AutoScroll = True
        ' AddSectionRow and AddFieldRow place rows at m_NextRow, so the counter must start at zero
        ' here. Its final value sets the row count at the end of this method.
        m_NextRow = 0

        Dim browseButton = CreateSmallButton("...", "Choose the destination folder for the backups")
        AddHandler browseButton.Click, Sub() BrowseDestination()

        ' Kept in a field, unlike the destination button, so code outside this method can reach
        ' it.
        m_BrowseEplanButton = CreateSmallButton("...", "Choose the fixed EPLAN.exe (e.g. C:\Program Files\EPLAN\Platform\2025.0.3\Bin\EPLAN.exe)")
        AddHandler m_BrowseEplanButton.Click, Sub() BrowseEplan()

        m_EplanSelectionCombo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The item order fixes the indexes: 0 is per project, 1 is a fixed executable.
        m_EplanSelectionCombo.Items.AddRange({"Per project", "Fixed:"})
        m_EplanSelectionCombo.Width = 96
        m_EplanExeBox.Width = 206
        AddHandler m_EplanSelectionCombo.SelectedIndexChanged, Sub() EplanSelectionChanged()

        ' The project versions follow the variant: re-read them when it changes.
        AddHandler m_VariantBox.Leave, Sub() RefreshProjectVersions()

        ' The second and third arguments give the allowed range. Keep is 0–9999, where 0 keeps all
        ' per the label below. Time-out is 5–600 minutes, the check interval 1–240 minutes, and
        ' the port 1–65535, the full TCP port range.
        PrepareNumeric(m_KeepBox, 0, 9999, 70)
        PrepareNumeric(m_TimeoutBox, 5, 600, 70)
        PrepareNumeric(m_RetryBox, 1, 240, 70)
        PrepareNumeric(m_SmtpPortBox, 1, 65535, 64)

        m_StartTimeBox.Width = 70
        m_StopAtBox.Width = 70
        m_MethodCombo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The position of each text in MethodTexts is its index in the combo.
        m_MethodCombo.Items.AddRange(MethodTexts)

        PrepareCheck(m_SubfolderCheck, "Subfolder per project")
        PrepareCheck(m_ExternalDocsCheck, "Include external documents (EPLAN backup)")
        PrepareCheck(m_ImagesCheck, "Include images (EPLAN backup)")
        PrepareCheck(m_MailCheck, "Report mail after each run")
        PrepareCheck(m_MailSuccessCheck, "also when all OK")
        ' The left margin indents the success option next to the main mail check, marking it as a
        ' sub-option.
        m_MailSuccessCheck.Margin = New Padding(10, 3, 0, 0)
        m_ToolTip.SetToolTip(m_MailCheck, "Send the report mail after every run (service, scheduled task, this window and Run backup now)")
        m_ToolTip.SetToolTip(m_MailSuccessCheck, "Also send the report when every project was backed up; off = only when something needs attention")
        PrepareCheck(m_SmtpSslCheck, "SSL")
        m_SmtpSslCheck.Margin = New Padding(8, 6, 0, 0)

        ' Each input gets the shared theme in one pass; the combos and boxes built later in this
        ' method are styled where they are created.
        For Each box As Control In {m_DestinationBox, m_KeepBox, m_MethodCombo, m_EplanSelectionCombo, m_EplanExeBox, m_VariantBox, m_TimeoutBox, m_StartTimeBox, m_StopAtBox, m_RetryBox, m_SmtpServerBox, m_SmtpPortBox, m_MailFromBox, m_MailToBox}
            ZenvinorUiTheme.StyleInput(box)
        Next

        m_ToolTip.SetToolTip(m_DestinationBox, "Backups go to <destination>\<project>\<project>_yyyyMMdd-HHmmss.zw1 (or .zip). Use a \\server\share path: the service does not see mapped drive letters.")
        m_ToolTip.SetToolTip(m_MethodCombo, "EPLAN backup needs EPLAN and a license usable by the service account; the ZIP copy (project file + .edb folder) needs neither. Zipped and archived projects (.elp, .elx, .ela) cannot be opened in EPLAN and always get the ZIP copy.")
        m_ToolTip.SetToolTip(m_MailToBox, "Type a mail address and press Enter or + to add it to the recipients. Several addresses at once: separate them by ; or a comma (pasting a list works too).")
        m_ToolTip.SetToolTip(m_VariantBox, "EPLAN product for the backup, e.g. Electric P8")
        m_ToolTip.SetToolTip(m_EplanExeBox, "Fixed: this EPLAN.exe backs up every project, whatever its version")
        m_ToolTip.SetToolTip(m_EplanSelectionCombo, "Per project: each project is backed up with the installed EPLAN of its own version (ProjectInfo.xml: 'Eplan version of the last modification or update'): the same version, otherwise another update of the same main version (e.g. 2027.0.x)." & Environment.NewLine & "Another main version is never used (it could convert the project); then the ZIP copy is made instead." & Environment.NewLine & "Fixed: always the EPLAN.exe on the right.")

        ' Sections are appended top to bottom in call order, so moving a call moves the row on the
        ' page.
        AddSectionRow(table, "Backup")
        AddFieldRow(table, "Destination", m_DestinationBox, browseButton, 30)
        AddFieldRow(table, "Method", m_MethodCombo, Nothing, 30)
        AddFieldRow(table, "Keep backups", CreateInlineRow(m_KeepBox, ZenvinorUiTheme.CreateMutedLabel("per project, 0 = keep all")), Nothing, 30)

        PrepareCheck(m_SameNameCheck, "Same filename (external versioning)")
        m_ToolTip.SetToolTip(m_SameNameCheck, "Replace <project>.zw1 or <project>.zip only after a complete backup. Retention is disabled; existing timestamped backups are kept. Enable versioning in SharePoint, OneDrive or your storage system yourself.")
        ' Same-name mode turns retention off, so the keep count is disabled while it is checked.
        ' CheckedChanged fires only on a change, so the box follows the check only from then on.
        AddHandler m_SameNameCheck.CheckedChanged, Sub() m_KeepBox.Enabled = Not m_SameNameCheck.Checked
        ' An empty caption gives a check box row with no label; 24 pixels keeps these rows tighter
        ' than the 30-pixel input rows.
        AddFieldRow(table, String.Empty, m_SameNameCheck, Nothing, 24)

        AddFieldRow(table, String.Empty, m_SubfolderCheck, Nothing, 24)
        AddFieldRow(table, String.Empty, m_ExternalDocsCheck, Nothing, 24)
        AddFieldRow(table, String.Empty, m_ImagesCheck, Nothing, 24)

        AddSectionRow(table, "EPLAN")
        AddFieldRow(table, "EPLAN.exe", CreateInlineRow(m_EplanSelectionCombo, m_EplanExeBox), m_BrowseEplanButton, 30)
        AddFieldRow(table, "Variant", m_VariantBox, Nothing, 30)
        AddFieldRow(table, "Time-out", CreateInlineRow(m_TimeoutBox, ZenvinorUiTheme.CreateMutedLabel("minutes per project, then EPLAN is ended")), Nothing, 30)

        AddSectionRow(table, "Schedule")
        m_RunModeCombo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 is the service, 1 the scheduled task, 2 this window; UpdateDependentFields
        ' reacts to the selected index.
        m_RunModeCombo.Items.AddRange({"Windows service (always running)", "Scheduled task (starts, backs up, closes)", "This window (start it yourself, keep it open)"})
        ZenvinorUiTheme.StyleInput(m_RunModeCombo)
        m_ToolTip.SetToolTip(m_RunModeCombo, "Service: a Windows service waits for the schedule. Scheduled task: Windows starts the program at the schedule; it makes the backups and closes. Create it with Service / task... > Create / update scheduled task." & Environment.NewLine & "This window: you start CalnoVik yourself and leave this window open (it may be minimised); it starts the backup at the schedule with your account. No service, no task and no administrator rights needed. Closing the window stops the schedule.")
        m_TaskAccountCombo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 2 ("Other user:") pairs with m_RunAsUserBox on the same row, where the account
        ' name is typed.
        m_TaskAccountCombo.Items.AddRange({"Current user", "Local System", "Other user:"})
        m_TaskAccountCombo.Width = 130
        ZenvinorUiTheme.StyleInput(m_TaskAccountCombo)
        ' The current user name is read once, when the table is built, and baked into the tooltip
        ' text.
        m_ToolTip.SetToolTip(m_TaskAccountCombo, "Windows account that runs the backups. EPLAN needs an account with an EPLAN license (and EPLAN started once by that user)." & Environment.NewLine & "Current user (" & RunAccount.GetCurrentUserName() & "): the service runs as you (password asked at install); the scheduled task runs only while you are signed in." & Environment.NewLine & "Local System: built-in account, usually no EPLAN license and no access to network shares." & Environment.NewLine & "Other user: the service or task runs as that user, also when nobody is signed in (password asked at install / task creation)." & Environment.NewLine & "The password is never stored by this program; Windows keeps it for the service or task.")
        m_RunAsUserBox.Width = 172
        ZenvinorUiTheme.StyleInput(m_RunAsUserBox)
        m_ToolTip.SetToolTip(m_RunAsUserBox, "Account as DOMAIN\user, user@domain or .\user (local account)")
        PrepareCheck(m_TaskWakeCheck, "Wake PC")
        m_TaskWakeCheck.Margin = New Padding(14, 6, 0, 0)
        m_ToolTip.SetToolTip(m_TaskWakeCheck, "Wake the computer from sleep to start the scheduled task")
        AddFieldRow(table, "Run as", m_RunModeCombo, Nothing, 30)
        AddFieldRow(table, "Account", CreateInlineRow(m_TaskAccountCombo, m_RunAsUserBox), Nothing, 30)
        ' Both combos route to UpdateDependentFields, since the account choice depends on the run
        ' mode.
        AddHandler m_RunModeCombo.SelectedIndexChanged, Sub() UpdateDependentFields()
        AddHandler m_TaskAccountCombo.SelectedIndexChanged, Sub() UpdateDependentFields()
        m_FirstRunBox.Width = 90
        ZenvinorUiTheme.StyleInput(m_FirstRunBox)
        ' The example date is tomorrow, computed once when the table is built.
        m_ToolTip.SetToolTip(m_FirstRunBox, "Date of the first night run as yyyy-MM-dd (e.g. " & DateTime.Today.AddDays(1).ToString("yyyy-MM-dd") & "). Empty = start with the next selected day.")
        AddFieldRow(table, "First run", CreateInlineRow(m_FirstRunBox, ZenvinorUiTheme.CreateMutedLabel("empty = now"), m_TaskWakeCheck), Nothing, 30)
        ' BuildDayChecks and BuildRepeatRow each return one control that fills the field cell.
        AddFieldRow(table, "Run on", BuildDayChecks(), Nothing, 30)
        AddFieldRow(table, "Repeat", BuildRepeatRow(), Nothing, 30)
        AddFieldRow(table, "Start at", CreateInlineRow(m_StartTimeBox, ZenvinorUiTheme.CreateMutedLabel("HH:mm on each selected day")), Nothing, 30)
        AddFieldRow(table, "Stop waiting at", CreateInlineRow(m_StopAtBox, ZenvinorUiTheme.CreateMutedLabel("HH:mm; projects still open are reported")), Nothing, 30)
        AddFieldRow(table, "Check every", CreateInlineRow(m_RetryBox, ZenvinorUiTheme.CreateMutedLabel("minutes while a user has the project open")), Nothing, 30)

        m_NextRunLabel.AutoSize = False
        m_NextRunLabel.Dock = DockStyle.Fill
        m_NextRunLabel.TextAlign = ContentAlignment.MiddleLeft
        m_NextRunLabel.AutoEllipsis = True
        AddFieldRow(table, "Next run", m_NextRunLabel, Nothing, 24)
        m_NextRunLabel.Dock = DockStyle.Fill
        ' This row passes no button, so the label spans the field and button columns. That gives
        ' long next-run texts more room before the ellipsis cuts them.
        table.SetColumnSpan(m_NextRunLabel, 2)
        ' Any of the three time boxes recomputes the next run on every keystroke, so UpdateNextRun
        ' also sees half-typed values.
        For Each box As TextBox In {m_FirstRunBox, m_StartTimeBox, m_StopAtBox}
            AddHandler box.TextChanged, Sub() UpdateNextRun()
        Next

        AddSectionRow(table, "Report mail")
        ' Both mail checks share one row, with the success option indented to its right.
        AddFieldRow(table, String.Empty, CreateInlineRow(m_MailCheck, m_MailSuccessCheck), Nothing, 26)
        m_SmtpServerBox.Width = 150
        AddFieldRow(table, "SMTP server", CreateInlineRow(m_SmtpServerBox, ZenvinorUiTheme.CreateMutedLabel("port"), m_SmtpPortBox, m_SmtpSslCheck), Nothing, 30)
        m_SmtpUserBox.Width = 150
        m_SmtpPasswordBox.Width = 140
        ' Masks the typed password on screen.
        m_SmtpPasswordBox.UseSystemPasswordChar = True
        ZenvinorUiTheme.StyleInput(m_SmtpUserBox)
        ZenvinorUiTheme.StyleInput(m_SmtpPasswordBox)
        m_ToolTip.SetToolTip(m_SmtpUserBox, "SMTP user name (e.g. the sender's mailbox). Empty = sign in as the Windows account that runs the backup.")
        m_ToolTip.SetToolTip(m_SmtpPasswordBox, "SMTP password. Stored encrypted for this computer (Windows DPAPI), so the service and the scheduled task can use it; it is never written to the logs.")
        AddFieldRow(table, "SMTP login", CreateInlineRow(m_SmtpUserBox, m_SmtpPasswordBox), Nothing, 30)
        m_TestMailButton = ZenvinorUiTheme.CreateButton("Send test mail", False)
        m_TestMailButton.Width = 124
        m_TestMailButton.Margin = New Padding(6, 0, 0, 0)
        AddHandler m_TestMailButton.Click, Sub() SendTestMail()
        m_ToolTip.SetToolTip(m_TestMailButton, "Send a test mail now with the settings shown (also unsaved ones), from this window with your Windows account. The result is shown and written to the activity log.")
        m_MailFromBox.Width = 150
        AddFieldRow(table, "From", CreateInlineRow(m_MailFromBox, m_TestMailButton), Nothing, 30)
        m_AddRecipientButton = CreateSmallButton("+", "Add the address typed on the left to the recipients (or press Enter)")
        AddHandler m_AddRecipientButton.Click, Sub() AddRecipients()
        ' MailToBoxKeyDown handles Enter in the address box; it works together with the
        ' accept-button swap below.
        AddHandler m_MailToBox.KeyDown, AddressOf MailToBoxKeyDown
        ' While the address is typed, Enter belongs to this box: steal the form
        ' default button so it does not fire and does not close the window.
        AddHandler m_MailToBox.Enter, Sub()
                                          ' The default button is saved on entry and cleared while
                                          ' the box has focus.
                                          m_SuspendedAcceptButton = AcceptButton
                                          AcceptButton = Nothing
                                      End Sub
        AddHandler m_MailToBox.Leave, Sub()
                                          ' The button is restored only if one was saved. Clearing
                                          ' the field afterwards means a second Leave without an
                                          ' Enter restores nothing.
                                          If m_SuspendedAcceptButton IsNot Nothing Then AcceptButton = m_SuspendedAcceptButton
                                          m_SuspendedAcceptButton = Nothing
                                      End Sub
        AddFieldRow(table, "To", m_MailToBox, m_AddRecipientButton, 30)
        m_MailToList.BackColor = ZenvinorUiTheme.InputBackColor
        m_MailToList.ForeColor = ZenvinorUiTheme.TextColor
        m_MailToList.BorderStyle = BorderStyle.FixedSingle
        ' Without integral height, the list keeps exactly the 58 pixels set below instead of
        ' shrinking to whole items.
        m_MailToList.IntegralHeight = False
        ' Several addresses can be selected with Shift or Ctrl, so Delete or "-" removes them
        ' together.
        m_MailToList.SelectionMode = SelectionMode.MultiExtended
        m_MailToList.Height = 58
        m_ToolTip.SetToolTip(m_MailToList, "Every address in this list receives the report mail. Select one or more and press Delete or - to remove them.")
        AddHandler m_MailToList.KeyDown, AddressOf MailToListKeyDown
        m_RemoveRecipientButton = CreateSmallButton("-", "Remove the selected recipients (or press Delete)")
        m_RemoveRecipientButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler m_RemoveRecipientButton.Click, Sub() RemoveRecipients()
        AddFieldRow(table, String.Empty, m_MailToList, m_RemoveRecipientButton, 64)
        ' Anchors are set after AddFieldRow places the controls, so the list stretches with its
        ' cell and the button stays top-left.
        m_MailToList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        m_RemoveRecipientButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        ' One row more than the counted rows, for the filler row added next.
        table.RowCount = m_NextRow + 1
        ' The filler row takes all leftover height. Only Absolute styles count toward the scroll
        ' minimum computed next, so this row adds nothing to it. For example, absolute rows of 30,
        ' 30 and 24 pixels would give an 84-pixel minimum, and a scroll bar appears once the table
        ' is shorter than that.
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' MinimumSize keeps the minimum width: a large minimum height also forces
        ' the minimum width. Without it, the pages fill the form height by stretching
        ' the gaps between the rows instead of leaving a free strip at the bottom.
        table.AutoScrollMinSize = New Size(0, CInt(table.RowStyles.Cast(Of RowStyle).Where(Function(style) style.SizeType = SizeType.Absolute).Sum(Function(style) style.Height)))

        ' The mail check and the backup method also drive UpdateDependentFields, which enables or
        ' disables the fields that depend on them.
        AddHandler m_MailCheck.CheckedChanged, Sub() UpdateDependentFields()
        AddHandler m_MethodCombo.SelectedIndexChanged, Sub() UpdateDependentFields()
        Return table
    End Function

#End Region

#Region "Progress and live updates"


    Private Function BuildProgressPanel() As Panel
        ' Height 50 minus padding 2 and 8 leaves 40 pixels, exactly the 20-pixel text line plus
        ' the 20-pixel bar row.
        Dim progressPanel = New Panel With {
            .Dock = DockStyle.Top, .Height = 50,
            .Padding = New Padding(0, 2, 0, 8)
        }
        m_ProgressText.AutoSize = False
        m_ProgressText.Dock = DockStyle.Top
        m_ProgressText.Height = 20
        m_ProgressText.TextAlign = ContentAlignment.MiddleLeft
        m_ProgressText.AutoEllipsis = True
        m_ProgressText.ForeColor = ZenvinorUiTheme.MutedTextColor

        Dim barRow = New Panel With {.Dock = DockStyle.Top, .Height = 20}
        ' Padding 4 above and below leaves a 12-pixel bar in the 20-pixel row. The 12-pixel right
        ' padding keeps a gap before the detail text.
        Dim barWrap = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 4, 12, 4)}
        m_ProgressBar.Dock = DockStyle.Fill
        barWrap.Controls.Add(m_ProgressBar)
        m_ProgressDetail.AutoSize = False
        m_ProgressDetail.Dock = DockStyle.Right
        m_ProgressDetail.Width = 170
        m_ProgressDetail.TextAlign = ContentAlignment.MiddleRight
        m_ProgressDetail.ForeColor = ZenvinorUiTheme.MutedTextColor
        ' Docked controls are laid out from the last added one, so the right-docked detail takes
        ' its 170 pixels first and the Fill wrapper gets what is left.
        barRow.Controls.Add(barWrap)
        barRow.Controls.Add(m_ProgressDetail)

        ' Added last, the text line is docked to the top first, and the bar row sits below it.
        progressPanel.Controls.Add(barRow)
        progressPanel.Controls.Add(m_ProgressText)
        Return progressPanel
    End Function

    ''' <summary>
    ''' Logs and run progress are refreshed before the per-project status, which reads its own
    ''' stored progress and statuses.
    ''' </summary>
    Private Sub OnProgressTick()
        FollowServiceLog()
        FollowRunLog()
        RefreshProgress()
        RefreshBackupStatus()
    End Sub

    ''' <summary>
    ''' Rebuilds the backup status cell and, during a run, the user cell of every project item. Each
    ''' cell stores its text plus a Color in the subitem Tag, which the owner drawing uses.
    ''' </summary>
    Private Sub RefreshBackupStatus()
        Dim statuses As Dictionary(Of String, ProjectRunStatus) = ProjectRunStatus.LoadAll()
        ' Without statuses every cell keeps its previous text and colour.
        If statuses Is Nothing Then Return

        Dim progress = RunProgress.Load()
        ' A run counts as active only when progress exists, is marked running and is not
        ' interrupted. This also guarantees progress is not Nothing wherever running is True
        ' below.
        Dim running = progress IsNot Nothing AndAlso progress.Running AndAlso
            Not progress.IsInterrupted()
        Dim changed As Boolean = False

        For Each item As ListViewItem In m_ProjectList.Items
            Dim record As ProjectRunStatus = Nothing
            ' Items without a record get "-" in muted colour. Their tooltip stays unchanged,
            ' because tip stays empty.
            Dim statusText As String = "-"
            Dim statusColor As Color = ZenvinorUiTheme.MutedTextColor
            Dim tip As String = String.Empty

            ' The item Tag holds the key under which the project's status was stored.
            If statuses.TryGetValue(CStr(item.Tag), record) Then
                ' Today's records show only the time, such as "14:05". Older ones add an invariant
                ' weekday, such as "Mon 14:05", so day names do not follow the user's language.
                Dim timeText As String = If(record.Time.Date = DateTime.Today, record.Time.ToString("HH:mm"), record.Time.ToString("ddd HH:mm", CultureInfo.InvariantCulture))
                tip = record.Detail

                ' A non-final result from a run that is no longer marked as running
                ' got stuck (e.g. the backup process was killed on shutdown). A
                ' scheduled check of an in-use project is not stuck and keeps its
                ' status.
                If Not record.IsFinal() AndAlso Not running AndAlso Not record.Detail.Contains("; next scheduled check") Then
                    statusText = "Not finished (run stopped)"
                    statusColor = ZenvinorUiTheme.WarningColor
                Else
                    ' The state strings are matched exactly; a state not listed falls to Case
                    ' Else.
                    Select Case record.State
                        Case "Pending"
                            statusText = "Queued"
                        Case "Checking"
                            statusText = "Checking users..."
                            statusColor = ZenvinorUiTheme.AccentHoverColor
                        Case "Confirming"
                            statusText = "Confirming no users..."
                            statusColor = ZenvinorUiTheme.AccentHoverColor
                        Case "InUse"
                            ' An in-use project keeps its "check again" schedule, so
                            ' a user who left shortly before midnight gets backed up
                            ' on the next run.
                            statusText = "Waiting: in use " & timeText
                            statusColor = ZenvinorUiTheme.WarningColor
                        Case "BackingUp"
                            ' Live per-project progress from the run progress (while
                            ' this run still works on this exact project): the ZIP is
                            ' the slow part on large projects, and the EPLAN phase
                            ' shows how long EPLAN has been working.
                            statusText = "Backing up..."
                            statusColor = ZenvinorUiTheme.AccentHoverColor
                            ' Live detail is shown only while the run is on this project, compared
                            ' by display name without regard to case.
                            If running AndAlso String.Equals(progress.CurrentProject, item.Text, StringComparison.OrdinalIgnoreCase) Then
                                ' A ZIP count wins over the phase: SubDone 37 of SubTotal 120
                                ' shows "Backing up: ZIP 37/120", in the info colour.
                                If progress.SubTotal > 0 Then
                                    statusText = $"Backing up: ZIP {progress.SubDone}/{progress.SubTotal}"
                                    statusColor = ZenvinorUiTheme.InfoColor
                                ElseIf progress.Phase.StartsWith("EPLAN", StringComparison.OrdinalIgnoreCase) Then
                                    ' Shows how long the current phase has run, measured from
                                    ' PhaseStartedAt to now.
                                    statusText = "Backing up: EPLAN " & FormatDuration(DateTime.Now - progress.PhaseStartedAt)
                                End If
                            End If
                        Case "OK"
                            ' A skipped (time out) or copy-only project got a ZIP; its
                            ' deviation from the EPLAN backup is colour-coded.
                            Dim isZip As Boolean = record.Detail.EndsWith(".zip", StringComparison.OrdinalIgnoreCase)
                            statusText = "OK  " & timeText & If(isZip, "  (zip)", "  (zw1)")
                            statusColor = If(isZip, ZenvinorUiTheme.InfoColor, ZenvinorUiTheme.SuccessColor)
                        Case "Failed"
                            statusText = "Failed  " & timeText
                            statusColor = ZenvinorUiTheme.ErrorColor
                        Case "Skipped"
                            statusText = "Skipped: in use  " & timeText
                            statusColor = ZenvinorUiTheme.WarningColor
                        Case "NotFound"
                            statusText = "Not found  " & timeText
                            statusColor = ZenvinorUiTheme.ErrorColor
                        Case "Stopped"
                            statusText = "Stopped  " & timeText
                            statusColor = ZenvinorUiTheme.WarningColor
                        Case "NotLicensed"
                            statusText = "Not licensed  " & timeText
                            statusColor = ZenvinorUiTheme.WarningColor
                        ' An unknown state is shown as its raw name, in the muted colour.
                        Case Else
                            statusText = record.State
                    End Select
                End If
            End If

            ' While a run is active, "Now" shows the user situation found by the
            ' run check; otherwise it follows the live scan.
            If running AndAlso record IsNot Nothing Then
                ' Only in-use or skipped, and confirming, backing-up or OK records set a text. For
                ' other states the text stays empty, and the cell keeps its last value.
                Dim usersText As String = String.Empty
                Dim usersColor As Color = ZenvinorUiTheme.MutedTextColor
                Select Case record.State
                    Case "InUse", "Skipped"
                        usersText = "In use (run check)  " & record.Time.ToString("HH:mm")
                        usersColor = ZenvinorUiTheme.WarningColor
                    Case "Confirming", "BackingUp", "OK"
                        usersText = "No users (run check)  " & record.Time.ToString("HH:mm")
                        usersColor = ZenvinorUiTheme.SuccessColor
                End Select
                ' ColStatus is the "Now" column; only this method writes its run-check text while
                ' a run is active.
                Dim usersItem = item.SubItems(ColStatus)
                ' Only a real change is written and flagged, so an idle tick triggers no repaint.
                If usersText.Length > 0 AndAlso usersItem.Text <> usersText Then
                    usersItem.Text = usersText
                    usersItem.Tag = usersColor
                    changed = True
                End If
            End If

            Dim statusItem = item.SubItems(ColBackup)
            ' The Tag is tested for a Color before the cast, so the first pass, with no colour
            ' stored yet, always writes the cell.
            If statusItem.Text <> statusText OrElse Not TypeOf statusItem.Tag Is Color OrElse CType(statusItem.Tag, Color) <> statusColor Then
                statusItem.Text = statusText
                statusItem.Tag = statusColor
                changed = True
            End If
            ' The tooltip joins name, status, detail and version information; it is rebuilt only
            ' when the record has a detail.
            If tip.Length > 0 Then item.ToolTipText = item.Text & ": " & statusText & " - " & tip & GetVersionTip(item)
        Next

        ' Owner-drawn items are not repainted automatically.
        If changed Then m_ProjectList.Invalidate()
    End Sub

#End Region

End Class
