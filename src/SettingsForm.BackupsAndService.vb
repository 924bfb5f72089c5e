' Serves the project list, the manual and scheduled backup runs, the service and scheduled-task
' commands, and the destination, EPLAN and mail recipient fields of the settings form. The list
' shows each project's latest backup and the project count against the license limit, sorts on
' column clicks and paints its cells in the theme colours. A manual run or a run started by this
' window executes a BackupEngine on a background thread and hands the outcome back to the UI
' thread through BeginInvoke. The flags m_Busy and m_WindowRunActive keep a second run or command
' from starting while one is active. ServiceCommand checks the license, saves the settings, aligns
' 'Run as' and asks for credentials before it runs a command, then refreshes the status label
' built by RefreshServiceStatus.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading

Partial Public Class SettingsForm
    Inherits Form

#Region "Project list"

    ''' <summary>
    ''' Fills the last backup column for every listed project from the latest backup file of that
    ''' project. The settings are collected once for the whole loop.
    ''' </summary>
    Private Sub RefreshLastBackups()
        Dim Settings As BackupSettings = CollectSettings()
        For Each Item As ListViewItem In m_ProjectList.Items
            ' The item's Tag holds the project file path, and the lookup uses the settings
            ' currently in the form, so a destination that has not been saved is already taken
            ' into account.
            Dim LatestBackup As FileInfo = BackupEngine.FindLatestBackup(Settings, CStr(Item.Tag))
            Dim IsZip As Boolean = (LatestBackup IsNot Nothing AndAlso LatestBackup.Extension.Equals(".zip", StringComparison.OrdinalIgnoreCase))
            ' Shows "-" when no backup exists; otherwise the time plus the extension in lower case
            ' without its dot. For example, a ".7Z" file shows as "  7z" and a ".zip" file as "
            ' zip".
            Item.SubItems(ColLastBackup).Text = If(LatestBackup Is Nothing,
                "-",
                LatestBackup.LastWriteTime.ToString("yyyy-MM-dd HH:mm") & If(IsZip, "  zip", "  " & LatestBackup.Extension.TrimStart("."c).ToLowerInvariant()))
            ' The colour goes into the subitem's Tag, where ListDrawSubItem reads it: muted when
            ' no backup exists, InfoColor for zip files and SuccessColor for any other extension.
            Item.SubItems(ColLastBackup).Tag =
                If(LatestBackup Is Nothing,
                    ZenvinorUiTheme.MutedTextColor,
                    If(IsZip, ZenvinorUiTheme.InfoColor, ZenvinorUiTheme.SuccessColor))
        Next
        ' Repaints the list so the new texts and colours appear.
        m_ProjectList.Invalidate()
    End Sub

    ''' <summary>
    ''' Updates the count label, its colour and its tooltip from the number of listed projects and
    ''' the license limit.
    ''' </summary>
    Private Sub UpdateCount()
        ' Without a license object, Integer.MaxValue stands for no limit, so the warning below can
        ' never apply.
        Dim Limit As Integer = If(m_License Is Nothing, Integer.MaxValue, m_License.MaxProjects)
        ' With 7 projects and a limit of 5, the label reads "7 project(s), license allows 5". With
        ' 5 or fewer projects the limit part is left out.
        m_CountLabel.Text =
            If(m_ProjectList.Items.Count = 0,
                "No projects yet: click Add project... or drop EPLAN project files (.elk, .elp, ...) on the list.",
                String.Format("{0} project(s)", m_ProjectList.Items.Count) &
                If(m_ProjectList.Items.Count > Limit,
                    String.Format(", license allows {0}", Limit),
                    String.Empty))
        m_CountLabel.ForeColor =
            If(m_ProjectList.Items.Count > Limit,
                ZenvinorUiTheme.WarningColor,
                ZenvinorUiTheme.MutedTextColor)
        ' Continuing the example, the tooltip names the first 5 projects as backed up and the last
        ' 2 as 'Not licensed'. Under the limit the tooltip is set to an empty string, which clears
        ' it.
        m_ToolTip.SetToolTip(
            m_CountLabel,
            If(m_ProjectList.Items.Count > Limit,
                String.Format(
                    "The license allows {0} projects: the first {0} of the saved list are backed up, the last {1} are reported as 'Not licensed'. " &
                    "Click License... to activate a license.",
                    Limit,
                    m_ProjectList.Items.Count - Limit),
                String.Empty))
        ' The label text can change the layout, so the column widths are adjusted again.
        FitLastColumn()
    End Sub

    ''' <summary>
    ''' Lets the last column take the width that the other columns leave over.
    ''' </summary>
    Private Sub FitLastColumn()
        If m_ProjectList.Columns.Count = 0 Then
            Return
        End If
        Dim UsedWidth As Integer = 0
        ' Sums every column except the last; with a single column the loop does not run and the
        ' sum stays 0.
        For Index As Integer = 0 To m_ProjectList.Columns.Count - 2
            UsedWidth += m_ProjectList.Columns(Index).Width
        Next
        ' With a client width of 800 and other columns of 470 in total, the last column gets 800 -
        ' 470 - 4 = 326. With a client width of 400 the result would be -74, so the minimum of 60
        ' applies.
        m_ProjectList.Columns(m_ProjectList.Columns.Count - 1).Width = Math.Max(60, m_ProjectList.ClientSize.Width - UsedWidth - 4)
    End Sub

    ''' <summary>
    ''' Returns the path of the first selected project, or an empty string after a status hint when
    ''' nothing is selected. Callers test the length of the result.
    ''' </summary>
    Private Function GetSelectedProject() As String
        If m_ProjectList.SelectedItems.Count = 0 Then
            SetStatus("Select a project first.")
            Return String.Empty
        End If
        Return CStr(m_ProjectList.SelectedItems(0).Tag)
    End Function

    Private Sub OpenSelectedProjectFolder()
        Dim ProjectFile As String = GetSelectedProject()
        If ProjectFile.Length > 0 Then
            ' Opens the folder that contains the project file; OpenFolder reports a folder that
            ' does not exist.
            OpenFolder(Path.GetDirectoryName(ProjectFile))
        End If
    End Sub

    Private Sub OpenSelectedBackupFolder()
        Dim ProjectFile As String = GetSelectedProject()
        If ProjectFile.Length > 0 Then
            ' The backup folder is derived from the form's current settings, so it can differ from
            ' the saved configuration.
            OpenFolder(BackupEngine.GetBackupFolder(CollectSettings(), ProjectFile))
        End If
    End Sub

    ''' <summary>
    ''' Delete removes the selected projects and Ctrl+A selects all of them. Marking the key as
    ''' handled keeps the list from processing it again.
    ''' </summary>
    Private Sub ListKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Delete Then
            RemoveSelectedProjects()
            e.Handled = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.A Then
            For Each Item As ListViewItem In m_ProjectList.Items
                Item.Selected = True
            Next
            e.Handled = True
        End If
    End Sub

    Private Sub ListDragEnter(sender As Object, e As DragEventArgs)
        ' Only file drops are accepted. The copy effect shows the user that files can be dropped
        ' here.
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub ListDragDrop(sender As Object, e As DragEventArgs)
        Dim DroppedFiles As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If DroppedFiles IsNot Nothing Then
            ' Files that are not project files are dropped from the set without a message; only
            ' the rest reach AddProjectFiles.
            AddProjectFiles(DroppedFiles.Where(Function(DroppedFile As String) BackupEngine.IsProjectFile(DroppedFile)))
        End If
    End Sub

    ''' <summary>
    ''' Clicking the current sort column reverses the order; clicking another column makes it the
    ''' sort column.
    ''' </summary>
    Private Sub ListColumnClick(sender As Object, e As ColumnClickEventArgs)
        If m_SortColumn = e.Column Then
            m_SortDescending = Not m_SortDescending
        Else
            m_SortColumn = e.Column
            ' A newly chosen last backup column starts descending, so the newest backups come
            ' first; every other column starts ascending.
            m_SortDescending = e.Column = ColLastBackup
        End If
        ' Re-sorts the items, and the invalidation repaints the header with its new sort marker.
        m_ProjectList.Sort()
        m_ProjectList.Invalidate()
    End Sub

    Private Sub ListDrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        ' Passes the sort column and direction so the header can mark the sorted column.
        ZenvinorUiTheme.DrawListHeader(e, m_ProjectList.Font, m_SortColumn, m_SortDescending)
    End Sub

    Private Sub ListDrawItem(sender As Object, e As DrawListViewItemEventArgs)
    End Sub

    Private Sub ListDrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        ' Starts with the default text colour, which stays in place for tagged columns whose Tag
        ' holds no Color.
        Dim CellColor As Color = ZenvinorUiTheme.TextColor
        Select Case e.ColumnIndex
            Case ColProject
                ' The project column is always white, whether the row is selected or not.
                CellColor = Color.White
            ' The version, users, backup status and last backup columns take their colour from
            ' the subitem's Tag when it holds a Color; otherwise they use the default text colour.
            Case ColVersion To ColLastBackup
                If TypeOf e.SubItem.Tag Is Color Then
                    CellColor = CType(e.SubItem.Tag, Color)
                End If
            Case Else
                ' Columns outside the named ranges are muted unless their row is selected.
                CellColor = If(e.Item.Selected, ZenvinorUiTheme.TextColor, ZenvinorUiTheme.MutedTextColor)
        End Select
        ZenvinorUiTheme.DrawListCell(e, m_ProjectList.Font, CellColor)
    End Sub

#End Region

#Region "Backups"

    ''' <summary>
    ''' Asks for confirmation and then backs up all projects once on a background thread.
    ''' RunBackupFinished receives the result on the UI thread.
    ''' </summary>
    Private Sub RunBackupNow()
        ' Returns without a message while another action holds the busy flag; this blocks a second
        ' start.
        If m_Busy Then
            Return
        End If
        If m_WindowRunActive Then
            SetStatus("The scheduled run of this window is active; wait until it has finished.")
            Return
        End If
        ' Runs before CollectSettings so the collected settings see any paths it has changed.
        ConvertMappedDrives()
        Dim Settings As BackupSettings = CollectSettings()
        ' A non-empty text means the settings are not usable. The text is shown to the user and
        ' nothing runs.
        Dim ErrorText As String = ValidateSettings(Settings)
        If ErrorText.Length > 0 Then
            MessageBox.Show(Me, ErrorText, "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' In the format, {1} is the line break and {2} the destination. {3} is the method text,
        ' chosen by using the enum value as an index into MethodTexts. The mail line is added only
        ' when report mail is enabled.
        Dim Question As String =
            String.Format(
                "Back up {0} project(s) now to:{1}{2}{1}{1}Method: {3}{1}Account: {4}\{5}{1}{1}" &
                "Projects that a user still has open are skipped; this run does not wait for them." &
                If(Settings.MailEnabled,
                    "{1}The report mail is sent to " & Settings.MailTo & " afterwards.",
                    String.Empty),
                Settings.Projects.Count,
                Environment.NewLine,
                Settings.DestinationFolder,
                MethodTexts(CInt(Settings.BackupMethod)),
                Environment.UserDomainName,
                Environment.UserName)
        If MessageBox.Show(Me, Question, "Auto Backup", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then
            Return
        End If
        ' SetBusy(True) stays in force until RunBackupFinished calls SetBusy(False) on the UI
        ' thread.
        SetBusy(True)
        SetStatus("Backup running...")
        ' A manual run gets no cancel event, so it runs until RunAll returns.
        Dim Engine As BackupEngine = New BackupEngine(Settings, Nothing)
        Dim Worker As New Thread(
            Sub()
                ' The Try and the Catch each assign all three results, so the callback always
                ' receives defined values.
                Dim AllSucceeded As Boolean
                Dim Failure As String
                Dim LogFile As String
                Try
                    Engine.StartLog("Manual run (settings window)")
                    ' Passes Date.Now in the position where the window run passes its deadline.
                    ' This matches the prompt's statement that projects still open are skipped
                    ' without waiting.
                    AllSucceeded = Engine.RunAll(False, Date.Now, True)
                    Failure = String.Empty
                    LogFile = Engine.LogFile
                Catch Ex As Exception
                    AllSucceeded = False
                    Failure = "The backup failed unexpectedly: " & Ex.Message
                    ' On an unexpected exception the full exception text goes to the service log,
                    ' and that call's return value becomes the log file reported to the user.
                    LogFile = BackupService.WriteServiceLog("The backup failed unexpectedly: " & Ex.ToString())
                End Try
                Try
                    ' BeginInvoke moves the result to the UI thread. It throws when the form's
                    ' handle no longer exists, for example after the window has closed, and the
                    ' result is then dropped.
                    BeginInvoke(New Action(Sub() RunBackupFinished(AllSucceeded, Failure, LogFile)))
                Catch
                End Try
            End Sub)
        ' As a background thread, the worker does not keep the process alive after the form
        ' closes.
        Worker.IsBackground = True
        Worker.Name = "CalnoVik manual run"
        Worker.Start()
    End Sub

    ''' <summary>
    ''' Starts a run in 'This window' mode once the next planned run is due. It returns early when a
    ''' run is already active, the form is busy or the loaded mode is not 'Window'.
    ''' </summary>
    Private Sub CheckWindowSchedule()
        If m_WindowRunActive OrElse m_Busy OrElse m_LoadedSettings Is Nothing OrElse m_LoadedSettings.RunMode <> RunModeKind.Window Then
            Return
        End If
        Dim Settings As BackupSettings
        Try
            ' Reads the saved settings again, so the run uses what is on disk rather than unsaved
            ' edits in the form. The mode is then checked once more against the file.
            Settings = BackupSettings.Load()
        Catch Ex As Exception
            SetStatus("Scheduled run not started: the settings file could not be read: " & Ex.Message)
            Return
        End Try
        If Settings.RunMode <> RunModeKind.Window Then
            Return
        End If
        Dim NextPlan As RunPlan
        Try
            NextPlan = ProjectScheduler.GetNext(Settings, Date.Now)
        Catch Ex As Exception
            SetStatus("Scheduled run not started: " & Ex.Message)
            AppendLog("ERROR in the window scheduler: " & Ex.ToString())
            Return
        End Try
        ' No plan, or a planned time still in the future, means there is nothing to start yet.
        If NextPlan Is Nothing OrElse NextPlan.RunAt > Date.Now Then
            Return
        End If
        ' Leaves the run for later while another backup run is active; it starts only when no
        ' other run is active.
        If IsRunActive() Then
            SetStatus("Scheduled run waits: another backup run is active (see Activity).")
            Return
        End If
        ' Deliberately with the current Windows account: while this window has
        ' started the run, the user is still at the machine.
        BackupService.WriteServiceLog(
            String.Format(
                "Run of this window for {0:yyyy-MM-dd} started ({1} project(s), waits for users until {2:yyyy-MM-dd HH:mm}, account {3}\{4}).",
                NextPlan.RunDay, Settings.Projects.Count, NextPlan.Deadline, Environment.UserDomainName, Environment.UserName))
        ' Set before the worker starts, so the next check and RunBackupNow see the active run at
        ' once. WindowRunFinished clears it.
        m_WindowRunActive = True
        ' The field keeps the cancel event reachable from outside this method. The lambda captures
        ' the local copy, so it keeps its own event even if the field is replaced later.
        m_WindowRunCancel = New ManualResetEvent(False)
        Dim CancelEvent As ManualResetEvent = m_WindowRunCancel
        ' The engine gets the reloaded settings and the cancel event.
        Dim Engine As BackupEngine = New BackupEngine(Settings, CancelEvent)
        SetStatus("Scheduled backup started by this window; keep it open until the run has finished.")
        ' Updates the status label to the active-run text at once.
        RefreshServiceStatus()
        m_WindowRunWorker = New Thread(
            Sub()
                Dim AllSucceeded As Boolean
                Dim Failure As String
                Dim LogFile As String
                Try
                    Engine.StartLog("Window run for the night of " & NextPlan.RunDay.ToString("yyyy-MM-dd"))
                    ' Passes the plan's deadline, the limit up to which this run waits for users
                    ' who still have a project open.
                    AllSucceeded = Engine.RunAll(False, NextPlan.Deadline, True, True)
                    Failure = String.Empty
                    LogFile = Engine.LogFile
                Catch Ex As Exception
                    AllSucceeded = False
                    Failure = "The backup failed unexpectedly: " & Ex.Message
                    LogFile = BackupService.WriteServiceLog("The backup failed unexpectedly: " & Ex.ToString())
                End Try
                ' This stays 0 when reading WaitingProjects throws.
                Dim Waiting As Integer
                Try
                    ' Read after the run, so it gives the number of projects still waiting for
                    ' users.
                    Waiting = Engine.WaitingProjects
                Catch
                End Try
                Try
                    ' Same hand-off to the UI thread as in the manual run; the result is lost if
                    ' the form's handle is gone.
                    BeginInvoke(New Action(Sub() WindowRunFinished(AllSucceeded, Failure, LogFile, Waiting)))
                Catch
                End Try
            End Sub)
        m_WindowRunWorker.IsBackground = True
        m_WindowRunWorker.Name = "CalnoVik window run"
        m_WindowRunWorker.Start()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after a window run. It clears the active flag and refreshes the backup
    ''' column and the status label. Busy was never set for this run, so it is not reset here.
    ''' </summary>
    Private Sub WindowRunFinished(allSucceeded As Boolean, failure As String, logFile As String, waiting As Integer)
        m_WindowRunActive = False
        RefreshLastBackups()
        RefreshServiceStatus()
        If failure.Length > 0 Then
            AppendLog("ERROR: " & failure)
            SetStatus("Scheduled backup failed; see the activity log.")
        Else
            ' Waiting projects take precedence in the message. With 2 waiting and allSucceeded
            ' False, it reads "Scheduled check finished: 2 project(s) waiting for users;
            ' independent retries scheduled. Some projects failed: see Activity." followed by the
            ' log path.
            SetStatus(
                If(waiting > 0,
                   "Scheduled check finished: " & waiting.ToString() & " project(s) waiting for users; independent retries scheduled." &
                       If(allSucceeded, String.Empty, " Some projects failed: see Activity."),
                   If(allSucceeded,
                      "Scheduled backup finished: all projects backed up.",
                      "Scheduled backup finished with problems: see the activity log.")) &
                " Log: " & logFile)
        End If
    End Sub

    ''' <summary>
    ''' Completes RunBackupNow on the UI thread. It releases the busy flag first, then updates the
    ''' last backup column and the status.
    ''' </summary>
    Private Sub RunBackupFinished(allSucceeded As Boolean, failure As String, logFile As String)
        SetBusy(False)
        RefreshLastBackups()
        ' A non-empty failure text means RunAll threw, so allSucceeded carries no meaning in that
        ' case.
        If failure.Length > 0 Then
            AppendLog("ERROR: " & failure)
            SetStatus("Backup failed; see the activity log.")
        Else
            SetStatus(
                If(allSucceeded,
                   "Backup finished: all projects backed up.",
                   "Backup finished with problems: see the activity log.") &
                " Log: " & logFile)
        End If
    End Sub

    ''' <summary>
    ''' Runs a service or task command such as "/install" or "/createtask". It passes through the
    ''' license, save, 'Run as', confirmation and credential steps in this order, and returns at the
    ''' first step that is refused or fails.
    ''' </summary>
    Private Sub ServiceCommand(command As String, confirmation As String)
        If m_Busy Then
            Return
        End If
        ' The commands ending in "task" ("/createtask", "/deletetask", "/runtask") concern the
        ' scheduled task; all others concern the service.
        Dim IsTaskCommand As Boolean = command.EndsWith("task", StringComparison.Ordinal)

        ' If 'Run as' is not set to this command's method yet, switch it and save first.
        If command = "/install" OrElse command = "/start" OrElse command = "/createtask" OrElse command = "/runtask" Then

            ' Service and task modes need a license or an active trial;
            ' 'This window' stays possible in Free mode.
            If (Not LicenseService.GetLicense(True).AllowsUnattended) Then
                MessageBox.Show(
                    Me,
                    "Windows service and Task Scheduler require a valid CalnoVik " &
                    "license or an active trial. Every Auto Backup license includes both " &
                    "modes. In Free mode, choose 'This window' or run a manual backup.",
                    "Auto Backup",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation)
                Return
            End If

            ' Unsaved changes are saved first so the command works with the settings shown in the
            ' form.
            If HasUnsavedChanges() Then
                If Not SaveSettings(False) Then
                    Return
                End If
            End If
            ' Even after a save attempt, the settings file must exist, because the commands work
            ' from the saved settings.
            If Not File.Exists(BackupSettings.GetSettingsFile()) Then
                MessageBox.Show(Me, "Save the settings first (projects and destination folder).", "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim ExpectedMode As RunModeKind = If(IsTaskCommand, RunModeKind.Task, RunModeKind.Service)
            ' "/install" and "/start" expect 'Service' mode, and the task commands expect 'Task'
            ' mode.
            If m_LoadedSettings.RunMode <> ExpectedMode Then
                Dim Target As String = BackupSettings.DescribeRunMode(ExpectedMode)
                If MessageBox.Show(
                    Me,
                    "'Run as' is set to '" & BackupSettings.DescribeRunMode(m_LoadedSettings.RunMode) &
                    "'. Switch it to '" & Target & "' and save?",
                    "Auto Backup",
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Question) <> DialogResult.OK Then
                    Return
                End If
                ' This only works while the combo items follow the order of the RunModeKind
                ' values, since the enum value is used as the index.
                m_RunModeCombo.SelectedIndex = CInt(ExpectedMode)
                If Not SaveSettings(False) Then
                    Return
                End If
            End If
        End If
        ' An empty confirmation text skips the question. With Button2 as the default, pressing
        ' Enter cancels.
        If confirmation.Length > 0 AndAlso
           MessageBox.Show(Me, confirmation, "Auto Backup", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.OK Then
            Return
        End If

        Dim NeedsPassword As Boolean = CommandNeedsPassword(command)
        If NeedsPassword Then
            Dim AccountName As String = RunAccount.GetEffectiveAccount(m_LoadedSettings)
            Dim Note As String = If(IsTaskCommand,
                "The scheduled task runs as this account, also when nobody is signed in.",
                "The Windows service runs as this account.") &
                " Use an account with an EPLAN license; start EPLAN once as this user so its EPLAN settings exist."
            ' A Nothing result means the dialog was cancelled; the command then does not run.
            Dim Password As String = PasswordDialog.Ask(Me, AccountName, Note)
            If Password Is Nothing Then
                Return
            End If
            Dim ErrorMessage As String = String.Empty
            ' The credentials are checked before elevation, so a wrong password is reported
            ' without a prompt for administrator rights.
            If Not RunAccount.ValidateCredentials(AccountName, Password, ErrorMessage) Then
                MessageBox.Show(Me, AccountName & ": " & ErrorMessage, "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            ' The password is kept only for the duration of the command. The Finally block below
            ' deletes it on success, failure and exception alike.
            RunAccount.SavePendingPassword(Password)
        End If
        SetBusy(True)
        Dim Result As String = String.Empty
        Dim Success As Boolean
        Try
            If NeedsPassword Then
                SetStatus("Waiting for administrator rights and the command " & command & "...")
                Success = ServiceControl.RunElevated(command, Result)
            Else
                If IsTaskCommand AndAlso m_LoadedSettings IsNot Nothing AndAlso
                   m_LoadedSettings.TaskAccount = TaskAccountKind.CurrentUser Then
                    ' Task of the current user: try without administrator rights first.
                    SetStatus("Running " & command & "...")
                    ' Tried first only for a task of the current user. If it fails, its output is
                    ' logged and the same command runs elevated.
                    Success = RunTaskCommandDirect(command, Result)
                    If Not Success Then
                        AppendLog(command & " without administrator rights failed (" & Result.Replace(Environment.NewLine, " | ") & "); trying again with administrator rights.")
                        SetStatus("Waiting for administrator rights and the command " & command & "...")
                        Success = ServiceControl.RunElevated(command, Result)
                    End If
                Else
                    SetStatus("Waiting for administrator rights and the command " & command & "...")
                    Success = ServiceControl.RunElevated(command, Result)
                End If
            End If
        Finally
            ' Cleared even when the command throws, so no pending password or busy state is left
            ' behind.
            RunAccount.DeletePendingPassword()
            SetBusy(False)
        End Try
        ' Line breaks in the result are replaced by " | " to keep the log entry on one line.
        ' "done" or "failed" is used when the command returned no text.
        AppendLog((If(IsTaskCommand, "Scheduled task ", "Service ")) & command & ": " & If(Result.Length > 0, Result.Replace(Environment.NewLine, " | "), If(Success, "done", "failed")))
        ' Forces a new task query so m_TaskExists is current for the follow-up questions below.
        RefreshServiceStatus(True)
        If Not Success Then
            MessageBox.Show(Me, If(Result.Length > 0, Result, "The command " & command & " failed."), "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        SetStatus(Result.Replace(Environment.NewLine, " "))
        ' After an install, offers to start the service when it is not yet running, and offers to
        ' remove a scheduled task that also exists.
        If command = "/install" Then
            Dim Running As Boolean
            ServiceControl.GetStatus(Running)
            If Not Running Then
                If MessageBox.Show(Me, Result & Environment.NewLine & Environment.NewLine & "Start the service now?", "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' The recursive call passes no confirmation. Busy was released by the Finally
                    ' block, so the guard at the top does not stop it.
                    ServiceCommand("/start", String.Empty)
                End If
            End If
            If m_TaskExists AndAlso
               MessageBox.Show(Me, "The scheduled task 'ZenviNor\AutoBackupAtNight' also exists. Remove it, so only the service makes the backups?", "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ServiceCommand("/deletetask", String.Empty)
            End If
        ElseIf command = "/createtask" Then
            ' In 'Scheduled task' mode the service no longer starts backups; offer to remove it.
            If ServiceControl.IsInstalled() AndAlso
               MessageBox.Show(Me, Result & Environment.NewLine & Environment.NewLine &
                    "The Windows service is still installed. It no longer starts backups in " &
                    "'Scheduled task' mode. Remove it now (administrator rights)?",
                    "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' Again a recursive call. "/uninstall" skips the license and 'Run as' block, which
                ' handles only the commands listed at the top.
                ServiceCommand("/uninstall", String.Empty)
            End If
        End If
    End Sub

    ' Task management without administrator rights for the account that is
    ' currently signed in.
    Private Function RunTaskCommandDirect(command As String, ByRef resultText As String) As Boolean
        ' Messages from ScheduledTask are collected in this builder and become the result text.
        Dim InfoText As New StringBuilder()
        ' Starts at 1, so an unknown command or an exception counts as a failure; only an exit
        ' code of 0 counts as success.
        Dim ExitCode As Integer = 1
        Try
            Select Case command
                Case "/createtask"
                    ExitCode = ScheduledTask.Create(m_LoadedSettings, InfoText)
                Case "/deletetask"
                    ExitCode = ScheduledTask.Delete(InfoText)
                Case "/runtask"
                    ExitCode = ScheduledTask.RunNow(InfoText)
            End Select
        Catch Ex As Exception
            InfoText.AppendLine("ERROR: " & Ex.Message)
        End Try
        ' Trim removes the final line break left by AppendLine.
        resultText = InfoText.ToString().Trim()
        Return ExitCode = 0
    End Function

    ''' <summary>
    ''' Builds the status line for the current run mode. The colour is green only when nothing
    ''' conflicts and a run is planned or active.
    ''' </summary>
    Private Sub RefreshServiceStatus(Optional forceTaskQuery As Boolean = False)
        ' A forced query (after a command) bypasses the 30-second throttle.
        If forceTaskQuery OrElse (Date.Now - m_LastTaskQuery).TotalSeconds >= 30 Then
            ' Refresh at most every 30 seconds; this keeps the form lighter while reacting promptly after own actions.
            m_LastTaskQuery = Date.Now
            m_TaskRunAs = ScheduledTask.QueryRunAs()
            ' A Nothing result means no task exists. An empty string counts as an existing task
            ' whose account is not shown.
            m_TaskExists = (m_TaskRunAs IsNot Nothing)
        End If
        Dim IsRunning As Boolean
        ' Sets IsRunning through the ByRef argument and returns the status text.
        Dim StatusText As String = ServiceControl.GetStatus(IsRunning)
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim NextPlan As RunPlan = Nothing
        Try
            NextPlan = If(m_LoadedSettings Is Nothing,
                Nothing,
                ProjectScheduler.GetNext(m_LoadedSettings, Date.Now))
        Catch Ex As Exception
            m_ServiceLabel.Text = "Schedule error: " & Ex.Message
            m_ServiceLabel.ForeColor = ZenvinorUiTheme.WarningColor
            Return
        End Try

        ' Without a license the service and the task do not back up; this is
        ' shown instead of the planned run.
        Dim CurrentLicense As LicenseInfo = LicenseService.GetLicense(False)
        ' Applies only to the service and task modes; 'This window' mode keeps its normal status
        ' without a license.
        If m_LoadedSettings IsNot Nothing AndAlso
           m_LoadedSettings.RunMode <> RunModeKind.Window AndAlso
           Not CurrentLicense.AllowsUnattended Then
            m_ServiceLabel.Text = "Service / task paused: license required. Choose 'This window' in Free mode."
            m_ServiceLabel.ForeColor = ZenvinorUiTheme.WarningColor
            Return
        End If

        Dim PlanText As String =
            If(NextPlan Is Nothing, "  -  no run planned",
               "  -  next run " & NextPlan.RunAt.ToString("ddd yyyy-MM-dd HH:mm", Culture))
        ' In 'Window' mode, a service or task that is still present is appended as a warning and
        ' turns the label to the warning colour.
        If m_LoadedSettings IsNot Nothing AndAlso m_LoadedSettings.RunMode = RunModeKind.Window Then
            ' A service or task that still exists next to this window is shown as a warning.
            Dim Extra As String =
                (If(ServiceControl.IsInstalled(), "  -  service still installed", String.Empty)) &
                (If(m_TaskExists, "  -  scheduled task still exists", String.Empty))
            m_ServiceLabel.Text = If(m_WindowRunActive,
                                     "This window: backup run active  -  keep this window open",
                                     "This window: keep it open" & PlanText) & Extra
            ' Green needs both: no leftover service or task, and either a planned run or an active
            ' one.
            m_ServiceLabel.ForeColor =
                If(Extra.Length = 0 AndAlso (NextPlan IsNot Nothing OrElse m_WindowRunActive),
                   ZenvinorUiTheme.SuccessColor,
                   ZenvinorUiTheme.WarningColor)
        ElseIf m_LoadedSettings IsNot Nothing AndAlso m_LoadedSettings.RunMode = RunModeKind.Task Then
            Dim Extra As String = (If(ServiceControl.IsInstalled(), "  -  service still installed", String.Empty))
            ' The task mode shows the task's account when one is known, and the next run only when
            ' the task exists.
            m_ServiceLabel.Text = (If(m_TaskExists,
                "Scheduled task: active" & (If(String.IsNullOrEmpty(m_TaskRunAs), String.Empty, " as " & m_TaskRunAs)) & PlanText,
                "Scheduled task: not created yet")) & Extra
            m_ServiceLabel.ForeColor =
                If(m_TaskExists AndAlso Extra.Length = 0, ZenvinorUiTheme.SuccessColor, ZenvinorUiTheme.WarningColor)
        Else
            ' 'Service' mode; a scheduled task that still exists is shown as a warning.
            Dim ServiceAccount As String = ServiceControl.GetServiceAccount()
            ' The next run is shown only while the service is running.
            m_ServiceLabel.Text =
                "Service: " & StatusText &
                If(ServiceAccount.Length > 0, " as " & ServiceAccount, String.Empty) &
                If(IsRunning, PlanText, String.Empty) &
                If(m_TaskExists, "  -  scheduled task also exists", String.Empty)
            m_ServiceLabel.ForeColor =
                If(IsRunning AndAlso Not m_TaskExists, ZenvinorUiTheme.SuccessColor, ZenvinorUiTheme.WarningColor)
        End If
    End Sub

    ''' <summary>
    ''' FolderPicker returns Nothing on cancel, and the box is left unchanged then.
    ''' </summary>
    Private Sub BrowseDestination()
        Dim Result As String = FolderPicker.Pick(
            Me,
            "Destination folder for the nightly EPLAN backups; type or paste a path in the address bar or Folder box",
            m_DestinationBox.Text)
        If Result IsNot Nothing Then
            ' A chosen mapped drive path is stored in its UNC form.
            m_DestinationBox.Text = UncPath.FromMappedDrive(Result)
            ' The backup folders depend on the destination, so the last backup column is read
            ' again.
            RefreshLastBackups()
        End If
    End Sub

    Private Sub BrowseEplan()
        Using Dialog As New OpenFileDialog()
            Dialog.Title = "EPLAN.exe used for the EPLAN backup"
            Dialog.Filter = "EPLAN.exe|EPLAN.exe|Programs (*.exe)|*.exe"
            Dialog.CheckFileExists = True
            ' Starts the dialog in the folder of the current EPLAN.exe only when that file exists.
            If File.Exists(m_EplanExeBox.Text) Then
                Dialog.InitialDirectory = Path.GetDirectoryName(m_EplanExeBox.Text)
            End If
            If Dialog.ShowDialog(Me) = DialogResult.OK Then
                m_EplanExeBox.Text = Dialog.FileName
            End If
        End Using
    End Sub

    Private Sub OpenFolder(folder As String)
        If Not Directory.Exists(folder) Then
            SetStatus("Folder does not exist yet: " & folder)
            Return
        End If
        ' The quotes keep a folder path with spaces together as one argument for Explorer.
        StartShell("explorer.exe", """" & folder & """")
    End Sub

    ''' <summary>
    ''' Opens a program, a console or a file through the shell. Exceptions become a status message
    ''' instead of reaching the caller.
    ''' </summary>
    Private Sub StartShell(fileName As String, arguments As String)
        Try
            ' Programs are started by name; any other file must exist.
            If Not fileName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso
               Not fileName.EndsWith(".msc", StringComparison.OrdinalIgnoreCase) AndAlso
               Not File.Exists(fileName) Then
                SetStatus("File does not exist yet: " & fileName)
                Return
            End If
            ' UseShellExecute lets Windows open a file by its association, which an .msc file
            ' needs.
            Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = True})
        Catch Ex As Exception
            SetStatus("Could not open " & fileName & ": " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the valid addresses from the To box into the recipient list and leaves the invalid
    ''' ones in the box.
    ''' </summary>
    Private Sub AddRecipients()
        Dim AddressesInBox As List(Of String) = BackupEngine.SplitMailAddresses(m_MailToBox.Text)
        If AddressesInBox.Count = 0 Then
            SetStatus("Type a mail address in the To box first.")
            m_MailToBox.Focus()
            Return
        End If
        ' The set compares case-insensitively and starts with the list's entries. Add returns
        ' False both for addresses already listed and for repeats within the same input.
        Dim Existing As New HashSet(Of String)(m_MailToList.Items.Cast(Of Object)().Select(Function(item) CStr(item)), StringComparer.OrdinalIgnoreCase)
        Dim Invalid As List(Of String) = AddressesInBox.Where(Function(address) Not BackupEngine.IsValidMailAddress(address)).ToList()
        Dim AddedCount As Integer = 0
        ' With two valid addresses that differ only in case, plus one invalid entry, one address
        ' is added, AddedCount becomes 1, and the invalid entry stays in the box.
        For Each Address As String In AddressesInBox.Where(Function(candidate) BackupEngine.IsValidMailAddress(candidate))
            If Existing.Add(Address) Then
                m_MailToList.Items.Add(Address)
                AddedCount += 1
            End If
        Next

        ' The invalid rest stays in the box for correction.
        m_MailToBox.Text = String.Join("; ", Invalid)
        m_MailToBox.Focus()
        If Invalid.Count > 0 Then
            MessageBox.Show(
                Me,
                "Not a valid mail address: " & String.Join(", ", Invalid) & Environment.NewLine & Environment.NewLine &
                "Correct it in the To box and add it again.",
                "Auto Backup",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation)
        End If
        ' The list change stays in the form until the user saves.
        SetStatus(String.Format("{0} recipient(s) added, {1} in total. Click Save to keep the change.", AddedCount, m_MailToList.Items.Count))
    End Sub

    Private Sub RemoveRecipients()
        If m_MailToList.SelectedItems.Count = 0 Then
            SetStatus("Select the recipients to remove first.")
            Return
        End If
        ' Copies the selection first, because removing items changes SelectedItems while it is
        ' being enumerated.
        For Each Item As Object In m_MailToList.SelectedItems.Cast(Of Object)().ToList()
            m_MailToList.Items.Remove(Item)
        Next
        SetStatus(String.Format("{0} recipient(s) left. Click Save to keep the change.", m_MailToList.Items.Count))
    End Sub

    Private Sub MailToBoxKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter adds the recipients. SuppressKeyPress keeps the key from also reaching the text
        ' box.
        If e.KeyCode = Keys.Enter Then
            AddRecipients()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub MailToListKeyDown(sender As Object, e As KeyEventArgs)
        ' Delete removes the selected recipients, the same as the remove action.
        If e.KeyCode = Keys.Delete Then
            RemoveRecipients()
            e.Handled = True
        End If
    End Sub

#End Region

End Class
