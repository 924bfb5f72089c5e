' Backs the settings window's save path and its project list. Saving converts mapped-drive paths
' to network paths first, then collects the settings from the controls, validates them, checks the
' license for unattended modes and writes the file. After a save it may offer to update the
' scheduled task or the service account. The project list keeps each project's full path in the
' item's Tag and a theme colour in each cell's Tag. The version, user-check and search helpers
' fill in those columns and refresh the list after adding or removing projects.
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.ServiceProcess
Imports System.Windows.Forms

Partial Public Class SettingsForm
    Inherits Form

    ''' <summary>
    ''' Decides whether a service command must ask for a password, based on the last saved settings
    ''' rather than the unsaved controls. Installing the service needs one for any account other
    ''' than LocalSystem, while creating the task needs one only for a specific user. With nothing
    ''' saved yet it returns False.
    ''' </summary>
    Private Function CommandNeedsPassword(ByVal command As String) As Boolean
        If m_LoadedSettings Is Nothing Then Return False
        If command = "/install" Then
            Return m_LoadedSettings.TaskAccount <> TaskAccountKind.LocalSystem
        End If
        If command = "/createtask" Then
            Return m_LoadedSettings.TaskAccount = TaskAccountKind.SpecificUser
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the first problem found as a user-facing message, or an empty string when the
    ''' settings are valid. The checks run in a fixed order, so only one message shows at a time and
    ''' the earliest failing rule wins.
    ''' </summary>
    Private Function ValidateSettings(ByVal settings As BackupSettings) As String
        If settings.Projects.Count = 0 Then
            Return "Add at least one EPLAN project."
        End If
        If settings.DestinationFolder.Length = 0 Then
            Return "Choose a destination folder for the backups."
        End If
        ' Fixed filenames collide when two projects share a file name, compared by name and
        ' extension and ignoring case. For example, C:\A\Plant.elk and D:\B\Plant.elk both group
        ' under Plant.elk, so the group count is 2 and the save is refused.
        If settings.SameFileName Then
            Dim projectGroups = settings.Projects.GroupBy(
                Function(project) Path.GetFileName(project), StringComparer.OrdinalIgnoreCase)
            If projectGroups.Any(Function(group) group.Count() > 1) Then
                Return "Fixed filenames would overwrite another project's backup. Use separate destinations or timestamped filenames for projects with identical names."
            End If
        End If
        Dim scheduleError As String = ValidateSchedule(settings)
        If scheduleError.Length > 0 Then
            Return scheduleError
        End If
        ' The variant and the executable matter only when the method uses the external program, so
        ' a ZIP-only backup skips both checks.
        If settings.BackupMethod <> BackupMethodKind.ZipOnly AndAlso settings.EplanVariant.Length = 0 Then
            Return "Fill in the EPLAN variant, e.g. Electric P8."
        End If
        If settings.BackupMethod <> BackupMethodKind.ZipOnly AndAlso
           settings.EplanSelection = EplanSelectionKind.Fixed AndAlso
           (settings.EplanExecutable.Length = 0 OrElse Not File.Exists(settings.EplanExecutable)) Then
            Return "Choose the fixed EPLAN.exe (not found: '" & settings.EplanExecutable & "'), or choose 'Per project'."
        End If
        If settings.MailEnabled AndAlso
           (settings.SmtpServer.Length = 0 OrElse settings.MailFrom.Length = 0 OrElse settings.MailTo.Length = 0) Then
            Return "Fill in SMTP server, From and To, or switch the report mail off."
        End If
        ' The recipient list is checked address by address, and the message names every invalid
        ' entry, joined with commas.
        Dim invalidRecipients = BackupEngine.GetMailRecipients(settings) _
            .Where(Function(address) Not BackupEngine.IsValidMailAddress(address)).ToList()
        If settings.MailEnabled AndAlso invalidRecipients.Count > 0 Then
            Return "Not a valid mail address under To: " & String.Join(", ", invalidRecipients) & ". Correct or remove it."
        End If
        If settings.TaskAccount = TaskAccountKind.SpecificUser Then
            If settings.RunAsUser.Length = 0 Then
                Return "Fill in the account under 'Account' (DOMAIN\user, user@domain or .\user)."
            End If
            ' Translating the account name to a security identifier resolves it against the local
            ' machine or domain. An unknown name throws, and the exception text is passed on in
            ' the message.
            Try
                Dim identity = New System.Security.Principal.NTAccount(RunAccount.NormalizeAccountName(settings.RunAsUser))
                identity.Translate(GetType(System.Security.Principal.SecurityIdentifier))
            Catch ex As Exception
                Return "The account '" & settings.RunAsUser & "' is not known on this computer or in the domain (" & ex.Message & ")."
            End Try
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks the first-run date and run times and every project's own schedule.</summary>
    Private Shared Function ValidateSchedule(ByVal settings As BackupSettings) As String
        ' The parsed time value is only needed to test that the text parses, so the same variable
        ' serves both time fields.
        Dim time As TimeSpan
        Dim firstRun As Date
        If Not BackupSettings.TryParseDate(settings.FirstRunDate, firstRun) Then
            Return "'First run' must be a date as yyyy-MM-dd, e.g. " & Date.Today.AddDays(1).ToString("yyyy-MM-dd") & ", or empty."
        End If
        If String.Equals(settings.RunDays, "None", StringComparison.OrdinalIgnoreCase) Then
            Return "Select at least one day under 'Run on'."
        End If
        If Not BackupSettings.TryParseTime(settings.StartTime, time) Then
            Return "'Start at' must be a time as HH:mm, e.g. 22:00."
        End If
        If Not BackupSettings.TryParseTime(settings.StopWaitingAt, time) Then
            Return "'Stop waiting at' must be a time as HH:mm, e.g. 06:00."
        End If
        ' The global schedule is checked first. Each project schedule is then converted to a
        ' settings object so the same validator applies, and its error gets the project's display
        ' name as a prefix.
        Dim mainError As String = ProjectSchedule.Validate(settings)
        If mainError.Length > 0 Then
            Return mainError
        End If
        For Each schedule As ProjectSchedule In settings.ProjectSchedules
            Dim scheduleError As String = ProjectSchedule.Validate(schedule.ToSettings())
            If scheduleError.Length > 0 Then
                Return BackupEngine.GetDisplayName(schedule.ProjectFile) & ": " & scheduleError
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns True once the settings file is written, even if the follow-up prompts are declined.
    ''' It returns False when validation, the license check or the write fails, and each failure is
    ''' reported in a message box.
    ''' </summary>
    Private Function SaveSettings(ByVal showResult As Boolean) As Boolean
        ' Mapped drive letters are rewritten in the controls before collecting, so the saved paths
        ' are network paths that an account without those mappings can reach.
        ConvertMappedDrives()
        Dim settings = CollectSettings()
        Dim errorText As String = ValidateSettings(settings)
        ' The license is only consulted when validation passed and the mode runs unattended,
        ' meaning the service or the task. Window mode needs no license check.
        If errorText.Length = 0 AndAlso settings.RunMode <> RunModeKind.Window Then
            Dim license = LicenseService.GetLicense(True)
            If Not license.AllowsUnattended Then
                errorText = "Windows service and Task Scheduler require a " &
                    "valid CalnoVik license or an active trial. Every Auto Backup license includes both modes. " &
                    "In Free mode, choose 'This window' or run a manual backup."
            End If
        End If
        If errorText.Length > 0 Then
            MessageBox.Show(Me, errorText, "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Try
            ' The old schedule key is taken before the loaded settings are replaced, so the later
            ' comparison can tell whether the task's schedule changed.
            Dim oldScheduleKey As String = If(m_LoadedSettings Is Nothing, String.Empty,
                GetTaskScheduleKey(m_LoadedSettings))
            settings.Save()
            m_LoadedSettings = settings
            ' Storing the serialized text marks the form as saved, so the unsaved-changes check
            ' compares against this text from now on.
            m_SavedIniText = settings.ToIniText()
            RefreshLastBackups()
            RefreshServiceStatus(True)
            If showResult Then
                If settings.RunMode = RunModeKind.Window Then
                    Dim nextRun = ProjectScheduler.GetNext(settings, System.DateTime.Now)
                    ' In window mode, a leftover service or task performs no backups, so the
                    ' status mentions each one that still exists.
                    Dim cleanup As String =
                        If(ServiceControl.IsInstalled(), " The service is still installed (it does not back up " &
                        "in this mode): remove it with Service / task...", String.Empty) &
                        If(m_TaskExists, " The scheduled task still exists (it does not back up " &
                        "in this mode): delete it with Service / task...", String.Empty)
                    SetStatus("Settings saved. " &
                        If(nextRun Is Nothing,
                            "No run planned: check 'First run' and 'Run on'.",
                            "Keep this window open: it starts the backup " & nextRun.Describe() & ".") & cleanup)
                ElseIf settings.RunMode = RunModeKind.Task Then
                    SetStatus("Settings saved." &
                        If(m_TaskExists, String.Empty, " Create the scheduled task with Service / task... > Create / update scheduled task."))
                    ' The task is only offered an update when it exists and its schedule key
                    ' differs from the one before the save.
                    If m_TaskExists AndAlso
                       oldScheduleKey <> GetTaskScheduleKey(settings) AndAlso
                       MessageBox.Show(Me,
                           "The schedule changed. Update the scheduled task to the new schedule?" &
                           Environment.NewLine & Environment.NewLine &
                           ScheduledTask.DescribeSchedule(settings),
                           "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' BeginInvoke runs the command after this method returns and the message
                        ' loop resumes, so the save finishes before the password prompt or task
                        ' update starts.
                        BeginInvoke(New Action(Sub() ServiceCommand("/createtask", String.Empty)))
                    End If
                Else
                    Dim isRunning As Boolean
                    Dim status As String = ServiceControl.GetStatus(isRunning)
                    SetStatus("Settings saved." & If(isRunning,
                        " The service uses them within a minute.",
                        " Service: " & status & " - install or start it with Service / task..."))
                    ' An empty service account is not compared, so no prompt appears. Otherwise
                    ' account names are compared ignoring case, and any difference offers to
                    ' reinstall under the selected account.
                    Dim serviceAccount As String = ServiceControl.GetServiceAccount()
                    Dim selectedAccount As String = RunAccount.GetEffectiveAccount(settings)
                    If serviceAccount.Length > 0 AndAlso
                       Not String.Equals(serviceAccount, selectedAccount, StringComparison.OrdinalIgnoreCase) Then
                        If MessageBox.Show(Me,
                            "The service now runs as " & serviceAccount & "." & Environment.NewLine &
                            "Change it to " & DescribeAccount(settings) & "?" &
                            If(selectedAccount = "LocalSystem", String.Empty, " The password of this account is asked next."),
                            "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            BeginInvoke(New Action(Sub() ServiceCommand("/install", String.Empty)))
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, "The settings could not be saved." & Environment.NewLine &
                BackupSettings.GetSettingsFile() & Environment.NewLine & Environment.NewLine & ex.Message,
                "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the destination and every listed project path from a mapped drive to its network
    ''' path. Every change is logged.
    ''' </summary>
    Private Sub ConvertMappedDrives()
        Dim mappedDestination As String = UncPath.FromMappedDrive(m_DestinationBox.Text.Trim())
        If Not String.Equals(mappedDestination, m_DestinationBox.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
            AppendLog("Destination converted to a network path for the service: " & mappedDestination)
            m_DestinationBox.Text = mappedDestination
        End If
        For Each item As ListViewItem In m_ProjectList.Items
            Dim oldFile As String = CStr(item.Tag)
            Dim mappedFile As String = UncPath.FromMappedDrive(oldFile)
            If Not String.Equals(mappedFile, oldFile, StringComparison.OrdinalIgnoreCase) Then
                AppendLog("Project path converted to a network path for the service: " & mappedFile)
                item.Tag = mappedFile
                item.SubItems(ColPath).Text = mappedFile
                ' Project schedules are keyed by project path, so they are moved to the new path;
                ' otherwise they would no longer match their project.
                For Each schedule As ProjectSchedule In m_ProjectSchedules.Where(
                    Function(entry) String.Equals(entry.ProjectFile, oldFile, StringComparison.OrdinalIgnoreCase))
                    schedule.ProjectFile = mappedFile
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Serializes the current controls and compares the result with the last saved text using an
    ''' ordinal comparison, so any difference, including case, counts as unsaved.
    ''' </summary>
    Private Function HasUnsavedChanges() As Boolean
        Return Not String.Equals(CollectSettings().ToIniText(), m_SavedIniText, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Enables or disables controls according to the current choices. The combo selected indexes
    ''' are compared directly with the enum values, so the order of the combo items must match the
    ''' enum order.
    ''' </summary>
    Private Sub UpdateDependentFields()
        For Each mailControl As Control In New Control() {
            m_MailSuccessCheck, m_SmtpServerBox, m_SmtpPortBox, m_SmtpSslCheck, m_SmtpUserBox,
            m_SmtpPasswordBox, m_MailFromBox, m_MailToBox, m_MailToList, m_AddRecipientButton,
            m_RemoveRecipientButton, m_TestMailButton}
            mailControl.Enabled = m_MailCheck.Checked
        Next
        ' The account fields are disabled in window mode; waking the PC is for the scheduled task.
        Dim taskMode As Boolean = (m_RunModeCombo.SelectedIndex = RunModeKind.Task)
        Dim windowMode As Boolean = (m_RunModeCombo.SelectedIndex = RunModeKind.Window)
        m_TaskAccountCombo.Enabled = Not windowMode
        ' The account name box is active only for the specific user.
        m_RunAsUserBox.Enabled = Not windowMode AndAlso m_TaskAccountCombo.SelectedIndex = TaskAccountKind.SpecificUser
        m_TaskWakeCheck.Enabled = taskMode

        ' Settings for the external program only apply when the method is not ZIP-only. The
        ' executable box and the browse button are further limited to the fixed-executable choice.
        Dim eplanBackup As Boolean = (m_MethodCombo.SelectedIndex <> BackupMethodKind.ZipOnly)
        For Each eplanControl As Control In New Control() {
            m_EplanSelectionCombo, m_VariantBox, m_TimeoutBox, m_ExternalDocsCheck, m_ImagesCheck}
            eplanControl.Enabled = eplanBackup
        Next
        Dim useExe As Boolean = eplanBackup AndAlso m_EplanSelectionCombo.SelectedIndex = EplanSelectionKind.Fixed
        m_EplanExeBox.Enabled = useExe
        ' The browse button is checked for Nothing before use.
        If m_BrowseEplanButton IsNot Nothing Then
            m_BrowseEplanButton.Enabled = useExe
        End If
    End Sub

    ''' <summary>
    ''' When the fixed choice is selected and the executable box is empty, it is prefilled with a
    ''' located executable. An existing entry is never overwritten.
    ''' </summary>
    Private Sub EplanSelectionChanged()
        If m_EplanSelectionCombo.SelectedIndex = EplanSelectionKind.Fixed AndAlso m_EplanExeBox.Text.Trim().Length = 0 Then
            m_EplanExeBox.Text = BackupSettings.FindEplanExecutable()
        End If
        UpdateDependentFields()
    End Sub

    ''' <summary>
    ''' Caches the installations found for one variant name. A rescan happens only when there is no
    ''' cache yet or the variant text changes, compared ignoring case, so "Electric P8" followed by
    ''' "electric p8" reuses the cached list.
    ''' </summary>
    Private Function GetInstallations() As List(Of EplanInstallation)
        Dim variantName As String = m_VariantBox.Text.Trim()
        If m_Installations Is Nothing OrElse
           Not String.Equals(m_InstallationsVariant, variantName, StringComparison.OrdinalIgnoreCase) Then
            m_Installations = EplanVersions.FindInstallations(variantName)
            m_InstallationsVariant = variantName
            AppendLog("EPLAN installations found: " &
                If(m_Installations.Count = 0, "none under Program Files\EPLAN", String.Join("; ",
                    m_Installations.Select(Function(installation) installation.ToString()))))
        End If
        Return m_Installations
    End Function

    ''' <summary>
    ''' For each listed project, reads its stored version, picks an installation for it and builds
    ''' the version cell, its colour and the tooltip text. Afterwards it repaints the list and
    ''' reports how many projects have no matching installation.
    ''' </summary>
    Private Sub RefreshProjectVersions()
        If m_ProjectList.Items.Count = 0 Then
            Return
        End If
        Dim installations As List(Of EplanInstallation) = GetInstallations()
        Dim usingFixedExe As Boolean = (m_EplanSelectionCombo.SelectedIndex = EplanSelectionKind.Fixed)
        Dim missingInstallations As Integer = 0
        ' Without a loaded license the limit is 2 versions. Only the allowed subset of the found
        ' installations may be used.
        Dim maxVersions As Integer = If(m_License Is Nothing, 2, m_License.MaxEplanVersions)
        Dim allowedInstallations As List(Of EplanInstallation) =
            LicenseService.GetAllowedInstallations(installations, maxVersions)
        For Each item As ListViewItem In m_ProjectList.Items
            Dim projectVersion As String = EplanVersions.ReadProjectVersion(CStr(item.Tag))
            Dim reason As String = String.Empty
            Dim installation As EplanInstallation = EplanVersions.SelectForProject(projectVersion, installations, reason)
            ' An installation that was selected but is outside the licensed subset is treated as
            ' if none were found, and the reason text lists the allowed versions.
            If installation IsNot Nothing AndAlso Not allowedInstallations.Contains(installation) Then
                reason = String.Format("not licensed: EPLAN {0} is not one of the {1} EPLAN version(s) the license allows ({2})",
                    installation.VersionText, maxVersions,
                    String.Join(", ", allowedInstallations.Select(Function(found) found.VersionText)))
                installation = Nothing
            End If

            Dim eplanItem As ListViewItem.ListViewSubItem = item.SubItems(ColVersion)
            eplanItem.Text = If(projectVersion.Length > 0, projectVersion, "?")
            ' The colour tells four cases apart. An unreadable version is muted, a missing
            ' installation is an error and is counted, an installation of the same version is
            ' success, and an installation of a different version uses normal text. The project
            ' version is parsed and reformatted so its text compares in the same form as the
            ' installation's.
            If projectVersion.Length = 0 Then
                eplanItem.Tag = ZenvinorUiTheme.MutedTextColor
            ElseIf installation Is Nothing Then
                eplanItem.Tag = ZenvinorUiTheme.ErrorColor
                missingInstallations += 1
            ElseIf installation.VersionText =
                   EplanVersions.FormatVersion(EplanVersions.ParseVersion(projectVersion)) Then
                eplanItem.Tag = ZenvinorUiTheme.SuccessColor
            Else
                eplanItem.Tag = ZenvinorUiTheme.TextColor
            End If
            ' Packed project types cannot be opened by the external program, so their colour is
            ' forced to muted. Their note says they are always copied as ZIP, whatever was
            ' selected.
            If BackupEngine.IsPackedProject(CStr(item.Tag)) Then
                eplanItem.Tag = ZenvinorUiTheme.MutedTextColor
                m_VersionInfo(CStr(item.Tag)) = "EPLAN " & eplanItem.Text & ": " &
                    BackupEngine.GetProjectTypeName(CStr(item.Tag)) &
                    ", cannot be opened in EPLAN: always backed up as ZIP copy"
                item.ToolTipText = item.Text & Environment.NewLine & m_VersionInfo(CStr(item.Tag))
            Else
                m_VersionInfo(CStr(item.Tag)) = "EPLAN " & eplanItem.Text & ": " &
                    BackupEngine.GetProjectTypeName(CStr(item.Tag)) & ", " &
                    If(usingFixedExe, "fixed EPLAN.exe " & m_EplanExeBox.Text.Trim(),
                        If(installation Is Nothing, "no EPLAN backup, ZIP copy - " & reason,
                           "backed up with EPLAN " & installation.VersionText & " (" & reason & ")"))
                item.ToolTipText = item.Text & Environment.NewLine & m_VersionInfo(CStr(item.Tag))
            End If
        Next
        m_ProjectList.Invalidate()
        ' The missing-installation count is only reported when installations are chosen per
        ' project. With a fixed executable the per-project match does not decide the backup.
        If missingInstallations > 0 AndAlso Not usingFixedExe Then
            SetStatus(String.Format("{0} project(s) have no installed EPLAN of their own version (red in the EPLAN column): they get a ZIP copy.", missingInstallations))
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored version note with a leading line break, ready to append to a tooltip, or
    ''' an empty string when the project has no note yet.
    ''' </summary>
    Private Function GetVersionTip(ByVal item As ListViewItem) As String
        Dim info As String = Nothing
        If m_VersionInfo.TryGetValue(CStr(item.Tag), info) Then
            Return Environment.NewLine & info
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Ignores a path that is already listed, compared ignoring case. New items get their cells in
    ''' column order: version, status, backup, another placeholder, the schedule shown as Default,
    ''' and the full path. Each colour Tag is set right after its cell is added.
    ''' </summary>
    Private Sub AddProjectItem(ByVal projectFile As String)
        For Each existing As ListViewItem In m_ProjectList.Items
            If String.Equals(CStr(existing.Tag), projectFile, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
        Next
        Dim exists As Boolean = File.Exists(projectFile)
        Dim item As New ListViewItem(BackupEngine.GetDisplayName(projectFile))
        item.Tag = projectFile
        item.SubItems.Add("...")
        item.SubItems(ColVersion).Tag = ZenvinorUiTheme.MutedTextColor
        item.SubItems.Add(If(exists, "Not checked yet", "Project file not found"))
        item.SubItems(ColStatus).Tag = If(exists, ZenvinorUiTheme.MutedTextColor, ZenvinorUiTheme.ErrorColor)
        item.SubItems.Add("-")
        item.SubItems(ColBackup).Tag = ZenvinorUiTheme.MutedTextColor
        item.SubItems.Add("-")
        item.SubItems.Add("Default")
        item.SubItems.Add(projectFile)
        m_ProjectList.Items.Add(item)
    End Sub

    Private Sub AddProjects()
        Using dialog As New OpenFileDialog()
            dialog.Title = "Add EPLAN projects to the nightly backup"
            dialog.Filter = "EPLAN projects (*.elk;*.ell;*.elr;*.els;*.elp;*.elx;*.ela)|" &
                "*.elk;*.ell;*.elr;*.els;*.elp;*.elx;*.ela|All files (*.*)|*.*"
            dialog.Multiselect = True
            dialog.CheckFileExists = True
            ' The dialog opens in the folder of the last listed project, when there is one.
            If m_ProjectList.Items.Count > 0 Then
                dialog.InitialDirectory = Path.GetDirectoryName(CStr(m_ProjectList.Items(m_ProjectList.Items.Count - 1).Tag))
            End If
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                AddProjectFiles(dialog.FileNames)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The added count is the change in list size, so skipped duplicates are not counted. For
    ''' example, picking 3 files when 1 is already listed reports 2 added. The list is then sorted
    ''' and the backup, version and count displays are refreshed.
    ''' </summary>
    Private Sub AddProjectFiles(ByVal files As IEnumerable(Of String))
        Dim beforeCount As Integer = m_ProjectList.Items.Count
        For Each projectFile As String In files
            AddProjectItem(UncPath.FromMappedDrive(projectFile))
        Next
        m_ProjectList.Sort()
        RefreshLastBackups()
        RefreshProjectVersions()
        UpdateCount()
        SetStatus(String.Format("{0} project(s) added. Click Save so the service uses them.",
            m_ProjectList.Items.Count - beforeCount))
    End Sub

    ''' <summary>
    ''' Lets the user pick a folder to search, starting at the last project's folder. A cancelled
    ''' picker returns Nothing and ends the method, and the chosen folder is converted from a mapped
    ''' drive before the search.
    ''' </summary>
    Private Sub AddProjectsFromFolder()
        If m_Busy Then Return
        Dim initialFolder As String = If(m_ProjectList.Items.Count > 0,
            Path.GetDirectoryName(CStr(m_ProjectList.Items(m_ProjectList.Items.Count - 1).Tag)), Nothing)
        Dim folder As String = FolderPicker.Pick(Me,
            "Folder to search for EPLAN projects (including all subfolders); " &
            "type or paste a path in the address bar or Folder box", initialFolder)
        If folder Is Nothing Then Return
        RunProjectSearch(New List(Of String) From {UncPath.FromMappedDrive(folder)})
    End Sub

    Private Sub SearchComputer()
        If m_Busy Then Return
        RunProjectSearch(Nothing)
    End Sub

    ''' <summary>
    ''' Without a license the project limit is unlimited. The current paths are copied into a
    ''' separate list so the dialog can mark projects that are already listed.
    ''' </summary>
    Private Sub RunProjectSearch(ByVal roots As List(Of String))
        Dim maxProjects As Integer = If(m_License Is Nothing, Integer.MaxValue, m_License.MaxProjects)
        Dim listed As IEnumerable(Of String) = m_ProjectList.Items.Cast(Of ListViewItem)().
            Select(Function(item) CStr(item.Tag)).ToList()
        SetBusy(True)
        Try
            Using dialog As New ProjectSearchDialog(roots, listed, maxProjects)
                Dim answer As DialogResult = dialog.ShowDialog(Me)
                ' The search summary is logged whenever a result exists, even when the dialog is
                ' cancelled or nothing is selected.
                If dialog.LastResult IsNot Nothing Then
                    Dim result As ProjectSearch.Result = dialog.LastResult
                    AppendLog(String.Format("Search in {0}: {1} project(s) found in {2} folders{3}{4}{5}.",
                        dialog.SearchedRoots, result.Found.Count, result.FoldersChecked,
                        If(dialog.AlreadyListed > 0, String.Format(", {0} already in the list", dialog.AlreadyListed), String.Empty),
                        If(result.SkippedFolders > 0, String.Format(", {0} folder(s) skipped (no access)", result.SkippedFolders), String.Empty),
                        If(result.Cancelled, ", stopped early", String.Empty)))
                End If
                If answer <> DialogResult.OK OrElse dialog.SelectedProjects.Count = 0 Then
                    SetStatus("No projects added.")
                    Return
                End If
                ' Busy is released before adding projects, so the add and refresh steps run in the
                ' normal state. The Finally block also releases it on every other exit.
                SetBusy(False)
                AddProjectFiles(dialog.SelectedProjects)
            End Using
        Finally
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default button, then removes the selected items. The
    ''' removals are only saved when the user clicks Save.
    ''' </summary>
    Private Sub RemoveSelectedProjects()
        If m_ProjectList.SelectedItems.Count = 0 Then
            SetStatus("Select the projects to remove first.")
            Return
        End If
        Dim message As String = String.Format(
            "Remove {0} project(s) from the nightly backup?{1}{1}" &
            "The projects and their existing backups stay on disk.",
            m_ProjectList.SelectedItems.Count, Environment.NewLine)
        If MessageBox.Show(Me, message, "Auto Backup", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Dim removedCount As Integer = m_ProjectList.SelectedItems.Count
        ' The selection is copied into a list first, because removing items changes the
        ' selected-items collection while it is being enumerated.
        For Each item As ListViewItem In m_ProjectList.SelectedItems.Cast(Of ListViewItem)().ToList()
            m_ProjectList.Items.Remove(item)
        Next
        UpdateCount()
        SetStatus(String.Format("{0} project(s) removed. Click Save to keep this change.", removedCount))
    End Sub

    ''' <summary>
    ''' Checks every listed project for open files and writes the state and time into the status
    ''' column. An automatic check does not log, does not refresh versions and does not set busy,
    ''' and it is skipped while a backup run is active. A manual check still runs then and notes in
    ''' the log that the project being copied will show as in use.
    ''' </summary>
    Private Sub CheckUsersNow(Optional ByVal automatic As Boolean = False)
        If m_Busy Then Return
        If m_ProjectList.Items.Count = 0 Then
            If Not automatic Then
                SetStatus("Add a project first.")
            End If
            Return
        End If
        Dim runActive As Boolean = IsRunActive()
        If automatic Then
            If runActive Then
                SetStatus("Automatic user check skipped: a backup run is active (see Activity).")
                Return
            End If
        End If

        If Not automatic Then SetBusy(True)
        Try
            Dim freeCount As Integer = 0
            If Not automatic Then
                AppendLog("--- Check users now ---" &
                    If(runActive, " (a backup run is active: the project it is copying shows as in use)", String.Empty))
            End If
            If Not automatic Then
                RefreshProjectVersions()
            End If
            For Each item As ListViewItem In m_ProjectList.Items
                Dim result As BackupEngine.ProjectCheckResult = BackupEngine.CheckProject(CStr(item.Tag))
                ' The error colour is the default, so NotFound and unverified results keep it.
                ' Free results use the success colour and InUse results the warning colour.
                Dim stateColor As Color = ZenvinorUiTheme.ErrorColor
                Dim stateText As String
                Select Case result.State
                    Case BackupEngine.ProjectState.Free
                        stateText = "No users"
                        stateColor = ZenvinorUiTheme.SuccessColor
                        freeCount += 1
                    Case BackupEngine.ProjectState.InUse
                        stateText = String.Format("In use ({0}/{1} files)", result.LockedFiles.Count, result.CheckedFiles)
                        stateColor = ZenvinorUiTheme.WarningColor
                    Case BackupEngine.ProjectState.NotFound
                        stateText = "Not found"
                    Case Else
                        stateText = "Could not verify"
                End Select
                item.SubItems(ColStatus).Text = stateText & "  " & DateTime.Now.ToString("HH:mm")
                item.SubItems(ColStatus).Tag = stateColor
                item.ToolTipText = item.Text & ": " & result.Describe() & GetVersionTip(item)
                If Not automatic Then AppendLog(item.Text & ": " & result.Describe())
                ' The checks run on the UI thread, so pending messages are processed after each
                ' project to keep the window responsive while the list is long.
                Application.DoEvents()
            Next
            m_ProjectList.Invalidate()
            ' The summary counts free projects against all listed ones. For example, 3 free out of
            ' 5 gives "3 of 5 project(s) have no users".
            SetStatus(String.Format("{0}{1} of {2} project(s) have no users and can be backed up.",
                If(automatic, "Users checked automatically: ", String.Empty),
                freeCount, m_ProjectList.Items.Count))
        Finally
            If Not automatic Then SetBusy(False)
        End Try
    End Sub

End Class
