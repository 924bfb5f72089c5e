' Builds and runs the backup program's settings window. The constructor styles the form and builds
' the layout, then loads the settings, falling back to defaults if they cannot be read. It then
' starts four Windows Forms timers that refresh the service status, the progress display, the user
' check and the in-window schedule. Per-project schedules are kept in m_ProjectSchedules and
' matched to list rows by full path, ignoring case. EditProjectSchedule replaces an entry from a
' dialog, and RefreshProjectSchedules writes a summary of it into each row. Service and
' scheduled-task work goes through ServiceCommand, which each context-menu item calls with a
' command-line switch and a confirmation text.
Imports System.IO
Imports System.Threading

Partial Public Class SettingsForm
    Inherits Form

    ' ----------------------------------------------------------------------
    '  Schedule controls
    ' ----------------------------------------------------------------------
    Private ReadOnly m_SameNameCheck As New CheckBox
    ''' <summary>
    ''' Its range is set to 0 to 10080 in BuildRepeatRow, so 0, which the tooltip calls "once per
    ''' selected day", can always be entered.
    ''' </summary>
    Private ReadOnly m_RepeatBox As New NumericUpDown
    ''' <summary>
    ''' Holds two items: index 0 is "minutes" and index 1 is "hours". BuildRepeatRow selects index
    ''' 0.
    ''' </summary>
    Private ReadOnly m_RepeatUnit As New ComboBox
    ''' <summary>
    ''' Kept in memory only until Save. EditProjectSchedule keeps one entry per path by removing
    ''' every match before it adds the dialog result.
    ''' </summary>
    Private ReadOnly m_ProjectSchedules As New List(Of ProjectSchedule)

    ' ----------------------------------------------------------------------
    '  Project list
    ' ----------------------------------------------------------------------
    Private Const ColProject As Integer = 0
    ''' <summary>
    ''' These column indexes are also SubItems indexes. RefreshProjectSchedules writes
    ''' SubItems(ColSchedule), so every row must already have sub-items up to index 5.
    ''' </summary>
    Private Const ColVersion As Integer = 1
    Private Const ColStatus As Integer = 2
    Private Const ColBackup As Integer = 3
    Private Const ColLastBackup As Integer = 4
    Private Const ColSchedule As Integer = 5
    Private Const ColPath As Integer = 6
    ''' <summary>
    ''' Each item's Tag holds the project path as a String. EditProjectSchedule and
    ''' RefreshProjectSchedules both read it back with CStr.
    ''' </summary>
    Private ReadOnly m_ProjectList As New ListView
    Private ReadOnly m_CountLabel As New Label
    Private ReadOnly m_ServiceLabel As New Label
    Private ReadOnly m_LicenseLabel As New Label
    Private m_License As LicenseInfo

    ' ----------------------------------------------------------------------
    '  Destination, method and EPLAN
    ' ----------------------------------------------------------------------
    Private ReadOnly m_DestinationBox As New TextBox
    Private ReadOnly m_KeepBox As New NumericUpDown
    Private ReadOnly m_MethodCombo As New ComboBox
    Private ReadOnly m_SubfolderCheck As New CheckBox
    Private ReadOnly m_ExternalDocsCheck As New CheckBox
    Private ReadOnly m_ImagesCheck As New CheckBox
    Private ReadOnly m_EplanExeBox As New TextBox
    Private ReadOnly m_EplanSelectionCombo As New ComboBox
    Private m_BrowseEplanButton As Button
    Private m_Installations As List(Of EplanInstallation)
    Private m_InstallationsVariant As String = Nothing
    ''' <summary>
    ''' Keys are compared ordinally ignoring case, so two keys that differ only in letter case share
    ''' one entry.
    ''' </summary>
    Private ReadOnly m_VersionInfo As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_VariantBox As New TextBox
    Private ReadOnly m_TimeoutBox As New NumericUpDown

    ' ----------------------------------------------------------------------
    '  Run mode and scheduled task
    ' ----------------------------------------------------------------------
    Private ReadOnly m_RunModeCombo As New ComboBox
    Private ReadOnly m_TaskAccountCombo As New ComboBox
    Private ReadOnly m_TaskWakeCheck As New CheckBox
    Private ReadOnly m_RunAsUserBox As New TextBox
    Private m_TaskRunAs As String
    Private m_TaskExists As Boolean
    Private m_LastTaskQuery As DateTime = DateTime.MinValue
    Private ReadOnly m_FirstRunBox As New TextBox
    Private ReadOnly m_DayChecks As New List(Of CheckBox)
    Private ReadOnly m_NextRunLabel As New Label

    ' ----------------------------------------------------------------------
    '  Progress
    ' ----------------------------------------------------------------------
    Private ReadOnly m_ProjectSplit As New SplitContainer
    Private ReadOnly m_ProgressBar As New FlatProgressBar
    Private ReadOnly m_ProgressText As New Label
    Private ReadOnly m_ProgressDetail As New Label
    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread, so the handlers wired in the constructor
    ''' can update controls directly without marshalling.
    ''' </summary>
    Private ReadOnly m_ProgressTimer As New System.Windows.Forms.Timer
    Private m_ProgressShown As Boolean
    Private m_WasRunning As Boolean
    Private ReadOnly m_UsersTimer As New System.Windows.Forms.Timer
    Private m_FollowedLog As String = String.Empty
    Private m_FollowedOffset As Long
    Private m_FollowedLogFinished As Boolean
    Private m_FollowFromTail As Boolean
    Private m_ServiceLogOffset As Long = -1L

    ' ----------------------------------------------------------------------
    '  Times, retries and mail
    ' ----------------------------------------------------------------------
    Private ReadOnly m_StartTimeBox As New TextBox
    Private ReadOnly m_StopAtBox As New TextBox
    Private ReadOnly m_RetryBox As New NumericUpDown
    Private ReadOnly m_MailCheck As New CheckBox
    Private ReadOnly m_MailSuccessCheck As New CheckBox
    Private ReadOnly m_SmtpServerBox As New TextBox
    Private ReadOnly m_SmtpPortBox As New NumericUpDown
    Private ReadOnly m_SmtpSslCheck As New CheckBox
    Private ReadOnly m_SmtpUserBox As New TextBox
    Private ReadOnly m_SmtpPasswordBox As New TextBox
    Private ReadOnly m_MailFromBox As New TextBox
    Private ReadOnly m_MailToBox As New TextBox
    Private ReadOnly m_MailToList As New ListBox
    Private m_AddRecipientButton As Button
    Private m_RemoveRecipientButton As Button
    Private m_SuspendedAcceptButton As IButtonControl
    Private m_TestMailButton As Button

    ' ----------------------------------------------------------------------
    '  Activity log, status and general state
    ' ----------------------------------------------------------------------
    Private ReadOnly m_LogBox As New RichTextBox
    Private ReadOnly m_LogLines As New List(Of ActivityLogLine)
    Private ReadOnly m_LogLevelCombo As New ComboBox
    Private m_LastLogKind As ActivityKind = ActivityKind.Normal
    Private ReadOnly m_StatusLabel As New Label
    Private ReadOnly m_ToolTip As New ToolTip
    Private ReadOnly m_ActionButtons As New List(Of Button)
    Private ReadOnly m_ServiceMenu As New ContextMenuStrip
    Private ReadOnly m_StatusTimer As New System.Windows.Forms.Timer
    Private m_LoadedSettings As BackupSettings
    Private m_SavedIniText As String = String.Empty
    Private m_SortColumn As Integer = ColProject
    Private m_SortDescending As Boolean
    Private m_NextRow As Integer
    ''' <summary>
    ''' While this is set, EditProjectSchedule returns at once without a message.
    ''' </summary>
    Private m_Busy As Boolean
    Private m_TestMailSending As Boolean
    Private ReadOnly m_WindowScheduleTimer As New System.Windows.Forms.Timer
    Private m_WindowRunActive As Boolean
    Private m_WindowRunCancel As ManualResetEvent
    Private m_WindowRunWorker As Thread

    Private Const LogLevelRegistryKey As String = "Software\ZenviNor\AutoBackupAtNight"

    Private Shared ReadOnly MethodTexts As String() = {
        "EPLAN backup (.zw1), ZIP copy as fallback",
        "EPLAN backup (.zw1) only",
        "ZIP copy only (no EPLAN needed)"}

    ' This builds the repeat row: a number, the unit (minutes/hours) and
    ' a small note (0 = once).
    Private Function BuildRepeatRow() As FlowLayoutPanel
        PrepareNumeric(m_RepeatBox, 0, 10080, 70)
        m_RepeatUnit.DropDownStyle = ComboBoxStyle.DropDownList
        m_RepeatUnit.Items.AddRange(New Object() {"minutes", "hours"})
        ' The index is set before the SelectedIndexChanged handler below is attached, so this
        ' first selection does not call UpdateNextRun while the form is still being built.
        m_RepeatUnit.SelectedIndex = 0
        m_RepeatUnit.Width = 90
        ZenvinorUiTheme.StyleInput(m_RepeatBox)
        ZenvinorUiTheme.StyleInput(m_RepeatUnit)
        m_ToolTip.SetToolTip(m_RepeatBox,
            "0 = once per selected day. Otherwise repeat every X minutes/hours between Start at and Stop " &
            "waiting at. Missed intervals are not replayed.")
        ' A changed schedule is visible in the form at once: recompute
        ' the next run.
        AddHandler m_RepeatBox.ValueChanged, Sub(sender, e) UpdateNextRun()
        AddHandler m_RepeatUnit.SelectedIndexChanged, Sub(sender, e) UpdateNextRun()
        ' The row only places the controls. Their values are read later through the m_RepeatBox
        ' and m_RepeatUnit fields, not through the returned panel.
        Return CreateInlineRow(m_RepeatBox, m_RepeatUnit, ZenvinorUiTheme.CreateMutedLabel("0 = once"))
    End Function

    ''' <summary>
    ''' Opens the schedule dialog for the one selected project and replaces that project's entry
    ''' with the dialog result. The change stays in memory: the list text and the next-run display
    ''' are refreshed, and the status asks the user to Save.
    ''' </summary>
    Private Sub EditProjectSchedule()
        If m_Busy Then Return
        ' Zero or several selected rows are both rejected with the same hint, because the dialog
        ' edits exactly one path.
        If m_ProjectList.SelectedItems.Count <> 1 Then
            SetStatus("Select one project, then click Schedule...")
            Return
        End If
        Dim projectPath As String = CStr(m_ProjectList.SelectedItems(0).Tag)
        ' For a project without its own entry, the dialog is seeded with this CollectSettings
        ' result and the third argument is True. Otherwise it is seeded with existing.ToSettings()
        ' and the third argument is False.
        Dim currentBase As BackupSettings = CollectSettings()
        Dim existing As ProjectSchedule =
            m_ProjectSchedules.FirstOrDefault(Function(schedule) SameProjectPath(schedule.ProjectFile, projectPath))
        ' The Using block disposes the dialog even when it is cancelled or closed early.
        Using dialog As New ProjectScheduleDialog(projectPath, If(existing Is Nothing, currentBase, existing.ToSettings()), existing Is Nothing)
            ' Any result other than OK returns before RemoveAll, so a cancelled edit leaves the
            ' list, the row text and the status untouched.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' RemoveAll drops every entry for this path, duplicates included. If dialog.Result is
            ' then Nothing, the project is left with no entry and its row reads "Default" again
            ' after the refresh.
            m_ProjectSchedules.RemoveAll(Function(schedule) SameProjectPath(schedule.ProjectFile, projectPath))
            If dialog.Result IsNot Nothing Then m_ProjectSchedules.Add(dialog.Result)
        End Using
        RefreshProjectSchedules()
        UpdateNextRun()
        SetStatus("Project schedule changed. Click Save to apply it.")
    End Sub

    Private Sub RefreshProjectSchedules()
        For Each item As ListViewItem In m_ProjectList.Items
            ' Matching uses SameProjectPath, so a Tag and a stored ProjectFile that differ only in
            ' case, or one relative and one absolute, still match. If several entries match, the
            ' first one wins.
            Dim schedule As ProjectSchedule =
                m_ProjectSchedules.FirstOrDefault(Function(candidate) SameProjectPath(candidate.ProjectFile, CStr(item.Tag)))
            ' For example, start "22:00" with RepeatMinutes 90 gives
            ' "22:00 / 90 min", and RepeatMinutes 0 gives "22:00 / daily". A non-empty RunDays
            ' is appended after a space.
            item.SubItems(ColSchedule).Text = If(schedule Is Nothing, "Default",
                schedule.StartTime & If(schedule.RepeatMinutes > 0, " / " & schedule.RepeatMinutes.ToString() & " min", " / daily") &
                If(schedule.RunDays.Length = 0, String.Empty, " " & schedule.RunDays))
        Next
    End Sub

    ''' <summary>
    ''' True when both name the same project file as full paths, ignoring case.
    ''' </summary>
    Private Shared Function SameProjectPath(first As String, second As String) As Boolean
        ' GetFullPath resolves a relative path against the current directory before comparing; for
        ' example, "C:\Proj\A.prj" and "c:\proj\a.PRJ" give True. It throws on null, empty or
        ' malformed input, so such a path makes the comparison throw instead of returning False.
        Return String.Equals(Path.GetFullPath(first), Path.GetFullPath(second), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Opens the service and task menu below the "Service / task..." button.
    ''' </summary>
    Private Sub ServiceButtonClick(sender As Object, e As EventArgs)
        ' DirectCast throws if sender is not a Button. This handler is attached only to the
        ' "Service / task..." button.
        Dim button As Button = DirectCast(sender, Button)
        ' The point is relative to the button, so (0, Height) opens the menu just under the
        ' button's left edge.
        m_ServiceMenu.Show(button, New Point(0, button.Height))
    End Sub

    Public Sub New()
        ZenvinorUiTheme.ApplyFormBase(Me, "Auto Backup v" & GetRunningVersion())
        StartPosition = FormStartPosition.CenterScreen
        ' With KeyPreview on, the form's KeyDown event fires before the focused control gets the
        ' key, which lets FormKeyDown see shortcuts first.
        KeyPreview = True
        ClientSize = New Size(1320, 980)
        MinimumSize = New Size(1200, 760)
        ' The window icon is taken from the running executable's file, so it always matches the
        ' program's own icon.
        Icon = Icon.ExtractAssociatedIcon(GetType(SettingsForm).Assembly.Location)
        ' The controls must exist before LoadIntoForm fills them and before the status and license
        ' labels are written.
        BuildLayout()
        RefreshLicense()
        ' If loading fails (corrupt file, no rights) the form still opens -
        ' with standard values and a visible error in the log.
        Dim settings As BackupSettings
        Try
            settings = BackupSettings.Load()
            ' Once Load has succeeded, the message depends only on whether the settings file
            ' exists, so a first start with no file shows the setup hint.
            SetStatus(If(File.Exists(BackupSettings.GetSettingsFile()),
                "Settings loaded.",
                "No settings yet: add projects and a destination folder, click Save, then install the service (Service...)."))
        Catch ex As Exception
            settings = New BackupSettings
            AppendLog("ERROR: the settings file could not be read, defaults are shown: " &
                      BackupSettings.GetSettingsFile() & " - " & ex.Message)
            SetStatus("Settings file could not be read; defaults shown.")
        End Try
        ' This runs before the baseline is taken below, so an executable path found by the search
        ' counts as already saved, not as a pending change.
        If String.IsNullOrWhiteSpace(settings.EplanExecutable) Then
            settings.EplanExecutable = BackupSettings.FindEplanExecutable()
        End If
        LoadIntoForm(settings)
        ' The settings as loaded are the baseline: a later change is
        ' compared against this text.
        m_SavedIniText = CollectSettings().ToIniText()
        ' This replaces the load message set above. After a read error, the error remains visible
        ' only in the log.
        SetStatus(If(settings.RunMode = RunModeKind.Window,
            "Run as 'This window': keep this window open (it may be minimised); it checks the users and makes " &
            "the backups at the scheduled time.",
            "The service checks the users and makes the backups by itself at the scheduled time; this window is " &
            "only for settings and monitoring."))
        ' Called once before the timer starts, so the service label is filled at once instead of
        ' after the first 5-second tick.
        RefreshServiceStatus(False)
        m_StatusTimer.Interval = 5000
        AddHandler m_StatusTimer.Tick, Sub(sender, e) RefreshServiceStatus(False)
        m_StatusTimer.Start()
        ' The backup always runs in the background; this form only shows
        ' what it is doing right now.
        RefreshProgress()
        m_ProgressTimer.Interval = 1000
        AddHandler m_ProgressTimer.Tick, Sub(sender, e) OnProgressTick()
        m_ProgressTimer.Start()
        ' Whether a user has a project open can change at any time.
        ' That is why "Check users" runs again every five minutes
        ' in the background.
        m_UsersTimer.Interval = 5 * 60 * 1000
        AddHandler m_UsersTimer.Tick, Sub(sender, e) CheckUsersNow(True)
        m_UsersTimer.Start()
        ' While this window is open, this is the scheduler.
        m_WindowScheduleTimer.Interval = 20000
        AddHandler m_WindowScheduleTimer.Tick, Sub(sender, e) CheckWindowSchedule()
        m_WindowScheduleTimer.Start()
        ' Shortcuts also work when focus is in the log box.
        AddHandler KeyDown, AddressOf FormKeyDown
        AddHandler FormClosing, AddressOf FormClosingHandler
        AddHandler Shown, AddressOf FormShown
    End Sub

    ''' <summary>
    ''' Docked controls are laid out starting from the last one added. So the settings table, added
    ''' last, takes the right 480 px first, the 24 px gap goes to its left, and the projects panel,
    ''' added first, fills what remains.
    ''' </summary>
    Private Sub BuildLayout()
        Dim mainPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18, 4, 18, 12)
        }
        Dim projectsPanel As Panel = BuildProjectsPanel()
        projectsPanel.Dock = DockStyle.Fill
        Dim splitPanel As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 24
        }
        Dim settingsPanel As TableLayoutPanel = BuildSettingsTable()
        settingsPanel.Dock = DockStyle.Right
        settingsPanel.Width = 480
        mainPanel.Controls.Add(projectsPanel)
        mainPanel.Controls.Add(splitPanel)
        mainPanel.Controls.Add(settingsPanel)

        Dim closeButton As Button = ZenvinorUiTheme.CreateButton("Close", False)
        AddHandler closeButton.Click, Sub(sender, e) Close()
        Dim saveButton As Button = ZenvinorUiTheme.CreateButton("Save", True)
        AddHandler saveButton.Click, Sub(sender, e) SaveSettings(True)
        Dim backupButton As Button = ZenvinorUiTheme.CreateButton("Run backup now", False)
        AddHandler backupButton.Click, Sub(sender, e) RunBackupNow()
        Dim logFolderButton As Button = ZenvinorUiTheme.CreateButton("Open log folder", False)
        AddHandler logFolderButton.Click, Sub(sender, e) OpenFolder(BackupSettings.GetLogFolder())
        Dim licenseButton As Button = ZenvinorUiTheme.CreateButton("License...", False)
        AddHandler licenseButton.Click, Sub(sender, e) ShowLicenseDialog()
        m_ToolTip.SetToolTip(licenseButton, "Activate a ZenviNor license (.lic file or pasted key), show the machine ID for a new license, or remove the license")
        Dim serviceButton As Button = ZenvinorUiTheme.CreateButton("Service / task...", False)
        AddHandler serviceButton.Click, AddressOf ServiceButtonClick
        Dim helpButton As Button = ZenvinorUiTheme.CreateButton("Help (F1)", False)
        AddHandler helpButton.Click, Sub(sender, e) ShowLocalHelp()
        Dim updatesButton As Button = ZenvinorUiTheme.CreateButton("Check for updates...", False)
        AddHandler updatesButton.Click, Sub(sender, e) CheckForUpdates()

        m_ToolTip.SetToolTip(closeButton, "Close the window (Esc). The service keeps running.")
        m_ToolTip.SetToolTip(saveButton, "Save the settings; the service uses them within a minute (Ctrl+S)")
        m_ToolTip.SetToolTip(backupButton, "Back up all projects now with your own account; projects that a user still has open are skipped (Ctrl+R)")
        m_ToolTip.SetToolTip(logFolderButton, "Open the folder with the logs of every run: " & BackupSettings.GetLogFolder())
        m_ToolTip.SetToolTip(serviceButton, "Windows service (install, start, stop, remove; administrator rights) or scheduled task (create from the schedule, run now, remove)")
        m_ToolTip.SetToolTip(helpButton, "Open local Auto Backup help (F1); no internet or license is needed")
        m_ToolTip.SetToolTip(updatesButton, "Manually check for a signed Auto Backup update; installation is never automatic")
        ' Only these four buttons are gathered; Close, Help, updates and License are left out of
        ' the list.
        m_ActionButtons.AddRange(New Button() {saveButton, backupButton, logFolderButton, serviceButton})
        ' Enter clicks Save and Esc clicks Close, unless the focused control handles the key
        ' itself.
        AcceptButton = saveButton
        CancelButton = closeButton
        ' The menu items are created here so the menu is complete before ServiceButtonClick can
        ' first show it.
        BuildServiceMenu()

        ' Status lines in the header: the service status, below it the
        ' license holder/status; clicking the license line opens the
        ' license dialog.
        m_ServiceLabel.AutoSize = False
        m_ServiceLabel.Dock = DockStyle.Fill
        m_ServiceLabel.Padding = New Padding(0, 0, 18, 0)
        m_ServiceLabel.TextAlign = ContentAlignment.BottomRight
        m_ServiceLabel.ForeColor = ZenvinorUiTheme.MutedTextColor
        m_LicenseLabel.AutoSize = False
        ' The license label is added after the Fill service label, so it is docked first and holds
        ' the bottom 28 px. The service label fills the space above it.
        m_LicenseLabel.Dock = DockStyle.Bottom
        m_LicenseLabel.Height = 28
        m_LicenseLabel.Padding = New Padding(0, 0, 18, 0)
        m_LicenseLabel.TextAlign = ContentAlignment.TopRight
        m_LicenseLabel.Cursor = Cursors.Hand
        AddHandler m_LicenseLabel.Click, Sub(sender, e) ShowLicenseDialog()
        m_ToolTip.SetToolTip(m_LicenseLabel, "ZenviNor license of this computer; click to activate or view the license")
        Dim rightInfo As New Panel With {.Width = 560, .BackColor = Color.Transparent}
        rightInfo.Controls.Add(m_ServiceLabel)
        rightInfo.Controls.Add(m_LicenseLabel)

        ' mainPanel is added before the footer, status bar and header, so among docked controls it
        ' is laid out last and takes the space they leave.
        Controls.Add(mainPanel)
        Controls.Add(ZenvinorUiTheme.CreateFooter(closeButton, saveButton, backupButton, logFolderButton,
                                                serviceButton, helpButton, updatesButton, licenseButton))
        Controls.Add(ZenvinorUiTheme.CreateStatusBar(m_StatusLabel, BackupSettings.GetSettingsFile()))
        Controls.Add(ZenvinorUiTheme.CreateHeader("Auto Backup v" & GetRunningVersion(),
            "Backs up closed EPLAN projects on shared or per-project schedules (service, scheduled task or this window).", rightInfo))
    End Sub

    Private Sub ShowLocalHelp()
        ZenviNorLifecycle.ProductLifecycle.ShowHelp(Me, "Auto Backup", GetRunningVersion(), GetHelpText())
    End Sub

    Private Sub CheckForUpdates()
        ZenviNorLifecycle.ProductLifecycle.ShowUpdates(Me, "Auto Backup", GetRunningVersion())
    End Sub

    Private Shared Function GetRunningVersion() As String
        ' ToString(3) keeps three fields, so a version a.b.c.d is shown as a.b.c in the title,
        ' header, help and update check.
        Return GetType(SettingsForm).Assembly.GetName().Version.ToString(3)
    End Function

    Private Shared Function GetHelpText() As String
        ' Joining with NewLine turns each empty string into a blank line, which separates the help
        ' sections.
        Return String.Join(Environment.NewLine, {
            "Purpose and first steps",
            "CalnoVik makes backups of configured EPLAN projects when they are not open. Add projects or search a folder, choose a destination, review the method and schedule, then click Save.",
            "",
            "Backup modes",
            "The program can run as a Windows service, a scheduled task, or only while this settings window stays open. Use Service / task... to install and manage unattended modes. A service/task runs under its configured Windows account; verify that account can read the source projects and write to the destination.",
            "EPLAN backup (.zw1) uses the matching EPLAN version where available. ZIP copy is the fallback and is used for zipped or archived projects. A busy project is not backed up until it is free; waiting and retry behavior is shown in the activity log.",
            "",
            "Projects, settings and logs",
            "Project schedules override the default schedule. The activity log shows backup progress, skipped projects and errors. Use Open log folder for run/service logs. Settings and encrypted mail credentials are stored outside the program folder under the ZenviNor application data locations; backups remain in the destination you configure.",
            "Review the EPLAN version and destination for every project before unattended use. Test the destination with Run backup now and check the created archive before relying on a schedule.",
            "",
            "Licensing and offline use",
            "Open License... to view the current state, machine ID, limits or import a signed license/activation document. Product and machine binding, entitlement limits and issuer-signed offline policy are checked locally. The configured offline period is issuer-controlled (up to 30 days); no online activation or revocation enforcement is enabled while the host is unconfigured. Keep signed license files private and never paste them into logs or support reports.",
            "",
            "Updates",
            "Check for updates is manual. Online hosting is not configured for this installation, so the action reports that state; it does not mean the installed version is current. The check never installs by itself. When a signed update is available, review the product/version and approve before downloading; close the service/task and program before updating through the ZenviNor Dashboard.",
            "",
            "Troubleshooting",
            "For EPLAN errors, verify the executable/variant and that the service account can use that EPLAN installation. If a backup fails, open the log folder and check the full run log. Do not remove or replace an existing archive manually while the program is writing it."})
    End Function

    ''' <summary>
    ''' Each item is added with its text, no image and a click handler. Service, scheduled-task and
    ''' removal items go through ServiceCommand with a switch; "Start service" passes an empty text
    ''' where the others pass a confirmation text. The console items go through StartShell.
    ''' </summary>
    Private Sub BuildServiceMenu()
        m_ServiceMenu.Items.Add("Install / update service", Nothing,
            Sub(sender, e) ServiceCommand("/install",
                "Install the Windows service 'CalnoVik' for this program?" & Environment.NewLine &
                Environment.NewLine & "Program: " & GetType(SettingsForm).Assembly.Location & Environment.NewLine &
                "Keep the program in this folder; the service starts it from here."))
        m_ServiceMenu.Items.Add("Start service", Nothing,
            Sub(sender, e) ServiceCommand("/start", String.Empty))
        m_ServiceMenu.Items.Add("Stop service", Nothing,
            Sub(sender, e) ServiceCommand("/stop",
                "Stop the service? A running backup is aborted and no backup is made until the service is started again."))
        m_ServiceMenu.Items.Add(New ToolStripSeparator())
        m_ServiceMenu.Items.Add("Open Windows Services (Log On account)", Nothing,
            Sub(sender, e) StartShell("services.msc", String.Empty))
        m_ServiceMenu.Items.Add("Open service log", Nothing,
            Sub(sender, e) StartShell(Path.Combine(BackupSettings.GetLogFolder(), "Service.log"), String.Empty))
        m_ServiceMenu.Items.Add(New ToolStripSeparator())
        m_ServiceMenu.Items.Add("Remove service", Nothing,
            Sub(sender, e) ServiceCommand("/uninstall",
                "Remove the Windows service?" & Environment.NewLine & Environment.NewLine &
                "The service makes no more backups. Settings, logs and existing backups are not deleted."))
        m_ServiceMenu.Items.Add(New ToolStripSeparator())
        ' This handler builds its text when clicked, so DescribeSchedule sees the CollectSettings
        ' result at that moment, including unsaved edits, not the state when the menu was built.
        m_ServiceMenu.Items.Add("Create / update scheduled task", Nothing,
            Sub(sender, e) ServiceCommand("/createtask",
                "Create the Windows scheduled task 'ZenviNor\AutoBackupAtNight'?" & Environment.NewLine &
                Environment.NewLine & "Schedule: " & ScheduledTask.DescribeSchedule(CollectSettings()) & Environment.NewLine &
                "It starts " & GetType(SettingsForm).Assembly.Location & " /task, which makes the backups and closes itself." &
                Environment.NewLine & "Keep the program in this folder."))
        m_ServiceMenu.Items.Add("Run scheduled task now", Nothing,
            Sub(sender, e) ServiceCommand("/runtask",
                "Check due projects and pending retries now through Task Scheduler?" & Environment.NewLine &
                "Only due projects run. Use 'Run backup now' to back up every configured project immediately."))
        m_ServiceMenu.Items.Add("Open Task Scheduler", Nothing,
            Sub(sender, e) StartShell("taskschd.msc", String.Empty))
        m_ServiceMenu.Items.Add("Remove scheduled task", Nothing,
            Sub(sender, e) ServiceCommand("/deletetask",
                "Remove the scheduled task?" & Environment.NewLine & Environment.NewLine &
                "The task makes no more backups. Settings, logs and existing backups are not deleted."))
        ' Styling is applied after every item and separator has been added, so all of them receive
        ' it.
        ZenvinorUiTheme.StyleMenu(m_ServiceMenu)
    End Sub
End Class
