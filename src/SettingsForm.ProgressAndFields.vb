' Follows two log files and the saved run progress so the form can show a live activity view and a
' progress bar, and also builds, fills and reads back the settings fields. FollowServiceLog and
' FollowRunLog are meant to be called again and again. They keep their read positions in form
' fields (m_ServiceLogOffset, m_FollowedLog, m_FollowedOffset) and hand each read to
' ReadAppendedText, which returns only complete lines. RefreshProgress combines RunProgress.Load
' with the followed-log check to pick one of four status texts. LoadIntoForm stores
' m_LoadedSettings, which CollectSettings and ProtectPasswordIfChanged later read for values the
' form does not edit and for the saved password. AddSectionRow and AddFieldRow share m_NextRow, so
' rows must be added in display order.
Imports System.IO

Partial Public Class SettingsForm
    Inherits Form

    ''' <summary>
    ''' Shows new lines of Service.log in the log folder, each marked "[service]". A negative
    ''' m_ServiceLogOffset means the file has not been seen yet this session.
    ''' </summary>
    Private Sub FollowServiceLog()
        Try
            Dim serviceLogFile As String = Path.Combine(BackupSettings.GetLogFolder(), "Service.log")
            ' Returning here leaves the offset negative, so the header and the tail are shown once
            ' the file appears.
            If Not File.Exists(serviceLogFile) Then Return

            If m_ServiceLogOffset < 0 Then
                ' First detection this session: show at most the last 3000 bytes of the log.
                AppendRawLog("----- Service and scheduled task: " & serviceLogFile & " -----")
            ElseIf New FileInfo(serviceLogFile).Length < m_ServiceLogOffset Then
                ' The log has been cleared or rotated.
                m_ServiceLogOffset = 0
            End If

            ' The flag is taken after the branch above, so it is true only on first detection. The
            ' offset is set to 0 so that ReadAppendedText can move it to the tail. For example, a
            ' 10000-byte log gives offset 7000, and the partial first line is dropped.
            Dim readFromBeginning As Boolean = m_ServiceLogOffset < 0
            If readFromBeginning Then m_ServiceLogOffset = 0
            Dim text As String = ReadAppendedText(serviceLogFile, m_ServiceLogOffset, If(readFromBeginning, 3000, 0))
            ' Empty when nothing was appended or the new bytes do not yet end in a line feed.
            If text.Length = 0 Then Return

            ' Blank lines vanish because of RemoveEmptyEntries. TrimEnd strips any carriage return
            ' still attached to a piece.
            For Each serviceLine As String In text.Split(New String() {Environment.NewLine, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                AppendRawLog("[service] " & serviceLine.TrimEnd(ControlChars.Cr))
            Next
        Catch
            ' The activity display is not critical: simply try again on the next tick.
        End Try
    End Sub

    ''' <summary>
    ''' Finds the newest Backup_*.log by comparing file names in descending order, ignoring case. It
    ''' switches to that file when it differs from the one being followed, then appends its newly
    ''' completed text as one block.
    ''' </summary>
    Private Sub FollowRunLog()
        Try
            Dim logDir As String = BackupSettings.GetLogFolder()
            If Not Directory.Exists(logDir) Then Return

            ' The file names sort by run start time, so the last one is the latest run.
            Dim latestLogFile As String =
                Directory.GetFiles(logDir, "Backup_*.log").
                OrderByDescending(Function(file As String) Path.GetFileName(file), StringComparer.OrdinalIgnoreCase).
                FirstOrDefault()
            If latestLogFile Is Nothing Then Return

            ' m_FollowedLog is expected to start as an empty string. An empty value is what marks
            ' the first file found, through isStartRun below.
            If Not String.Equals(latestLogFile, m_FollowedLog, StringComparison.OrdinalIgnoreCase) Then
                ' A newer run log than the one being followed (or the first one found).
                Dim isStartRun As Boolean = m_FollowedLog.Length = 0
                m_FollowedLog = latestLogFile
                m_FollowedOffset = 0
                m_FollowedLogFinished = False
                m_FollowFromTail = isStartRun
                AppendRawLog(If(isStartRun, "----- Latest run log: ", "----- New run: ") & latestLogFile & " -----")
            End If

            ' When following starts fresh, show at most the last 200000 bytes of the run log.
            Dim tailBytes As Integer = If(m_FollowFromTail, 200000, 0)
            ' The flag is cleared before reading, so only the first read after a switch is limited
            ' to the tail. Later reads continue from m_FollowedOffset.
            m_FollowFromTail = False
            Dim pendingText As String = ReadAppendedText(m_FollowedLog, m_FollowedOffset, tailBytes)
            If pendingText.Length > 0 Then
                ' The "] RESULT: " marker means the run wrote its result. IsFollowedLogActive then
                ' reports the log as inactive.
                If pendingText.Contains("] RESULT: ") Then m_FollowedLogFinished = True
                AppendRawLog(pendingText.TrimEnd(ControlChars.Cr, ControlChars.Lf))
            End If
        Catch
            ' The activity display is not critical: simply try again on the next tick.
        End Try
    End Sub

    ''' <summary>
    ''' Reads bytes added to logFile since offset and moves offset past the last complete line. The
    ''' file is opened with read, write and delete sharing so the writing process is not blocked.
    ''' For example, with offset 100 and a 250-byte file whose last line feed sits at buffer index
    ''' 119, it returns those 120 bytes decoded and sets offset to 220. The last 30 bytes wait for a
    ''' later call.
    ''' </summary>
    Private Shared Function ReadAppendedText(logFile As String, ByRef offset As Long, tailBytes As Integer) As String
        Using logStream As New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Dim skippedOldText As Boolean = False
            ' A positive tailBytes overrides the incoming offset only when the file is longer than
            ' the tail. A shorter file is read from the offset the caller set, which callers set
            ' to 0.
            If tailBytes > 0 AndAlso logStream.Length > tailBytes Then
                offset = logStream.Length - tailBytes
                skippedOldText = True
            End If
            ' Also catches a file that has shrunk below the offset. FollowServiceLog resets its
            ' own offset for that case before calling.
            If logStream.Length <= offset Then Return String.Empty

            logStream.Seek(offset, SeekOrigin.Begin)
            ' At most 4 MiB is read per call, so a large backlog is consumed over several calls.
            ' The minimum keeps the CInt conversion within range.
            Dim count As Integer = CInt(Math.Min(logStream.Length - offset, 4 * 1024 * 1024))
            Dim buffer(count - 1) As Byte
            Dim read As Integer = 0
            ' Read may return fewer bytes than asked, so the loop continues until count is reached
            ' or the stream reports no more data.
            While read < count
                Dim chunkRead As Integer = logStream.Read(buffer, read, count - read)
                If chunkRead <= 0 Then Exit While
                read += chunkRead
            End While
            If read = 0 Then Return String.Empty

            ' Only consume completely written lines; the rest is read in the next tick.
            Dim newLineOffset As Integer = Array.LastIndexOf(buffer, CByte(10), read - 1)
            ' Without a complete line the offset stays unchanged and the same bytes are read again
            ' next time.
            If newLineOffset < 0 Then Return String.Empty

            ' The offset moves only past the consumed bytes, ending with the line feed.
            offset += newLineOffset + 1
            Dim text As String = System.Text.Encoding.UTF8.GetString(buffer, 0, newLineOffset + 1)
            If skippedOldText Then
                ' The beginning of the tail section cuts a line; remove the first line.
                Dim firstNewLine As Integer = text.IndexOf(ControlChars.Lf)
                text = If(firstNewLine >= 0, text.Substring(firstNewLine + 1), String.Empty)
            End If
            Return text
        End Using
    End Function

    ''' <summary>
    ''' Treats the followed run log as active when a log is followed, no result marker has been
    ''' seen, and the file was written within the last 20 minutes. Any exception gives False.
    ''' </summary>
    Private Function IsFollowedLogActive() As Boolean
        Try
            Return m_FollowedLog.Length > 0 AndAlso
                   Not m_FollowedLogFinished AndAlso
                   (DateTime.Now - File.GetLastWriteTime(m_FollowedLog)).TotalMinutes < 20
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the saved progress. The log check covers runs that write no progress information.
    ''' </summary>
    Private Function IsRunActive() As Boolean
        Dim progress As RunProgress = RunProgress.Load()
        If progress IsNot Nothing AndAlso progress.Running AndAlso Not progress.IsInterrupted() Then Return True
        Return IsFollowedLogActive()
    End Function

    ''' <summary>
    ''' Shows one of four states: no progress but an active log, no progress at all, a live or
    ''' interrupted run, or the finished last run.
    ''' </summary>
    Private Sub RefreshProgress()
        Dim progress As RunProgress = RunProgress.Load()
        ' Setting m_ProgressShown to False after the log-based message lets the idle message
        ' replace it once the log goes quiet. After a progress file has been shown, the last
        ' display is kept.
        If progress Is Nothing Then
            If IsFollowedLogActive() Then
                ShowProgress("A backup run is active (started by a program version without progress information); its log is shown below.",
                             ZenvinorUiTheme.TextColor, 0, ZenvinorUiTheme.AccentColor, "running", m_FollowedLog)
                m_ProgressShown = False
            ElseIf Not m_ProgressShown Then
                ShowProgress("No backup has run yet with this version. The progress of the service and of Run backup now is shown here.",
                             ZenvinorUiTheme.MutedTextColor, 0, ZenvinorUiTheme.AccentColor, String.Empty, String.Empty)
            End If
            Return
        End If

        m_ProgressShown = True
        ' The invariant culture keeps the "ddd" day names in English whatever the system culture
        ' is.
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim modeText As String = GetShortMode(progress.Mode)
        Dim fraction As Double = progress.GetFraction()

        ' A record still marked as running but reported by IsInterrupted is handled by the ElseIf
        ' below as an interrupted run.
        If progress.Running AndAlso Not progress.IsInterrupted() Then
            Dim statusText As String
            If progress.Phase.StartsWith("Waiting", StringComparison.OrdinalIgnoreCase) Then
                ' The minutes to the next check are rounded up and clamped at 0. For example, 4
                ' minutes 10 seconds away gives 4.17, which shows as 5, and a time already passed
                ' shows 0.
                statusText = String.Format("{0}; next check {1:HH:mm} (in {2} min), stop waiting {3}",
                                           progress.Phase, progress.NextCheckAt,
                                           Math.Max(0, CInt(Math.Ceiling((progress.NextCheckAt - DateTime.Now).TotalMinutes))),
                                           progress.Deadline.ToString("ddd HH:mm", culture))
            ElseIf progress.CurrentProject.Length > 0 Then
                statusText = progress.CurrentProject & ": " & progress.Phase
                If progress.SubTotal > 0 Then
                    statusText &= String.Format(" ({0} / {1} files)", progress.SubDone, progress.SubTotal)
                End If
                ' For phases starting with either of these prefixes, the time spent in the current
                ' phase is added to the text.
                If progress.Phase.StartsWith("EPLAN", StringComparison.OrdinalIgnoreCase) OrElse progress.Phase.StartsWith("Confirming", StringComparison.OrdinalIgnoreCase) Then
                    statusText &= "  " & FormatDuration(DateTime.Now - progress.PhaseStartedAt)
                End If
            Else
                statusText = progress.Phase
            End If
            ' For example: "Manual run  -  2 of 5 project(s) done  -  " followed by the status
            ' text.
            Dim barText As String = String.Format("{0}  -  {1} of {2} project(s) done  -  {3}", modeText, progress.Done, progress.Total, statusText)
            ' The detail shows the fraction as a whole percentage plus the elapsed time. For
            ' example, 0.4 after 12 minutes 5 seconds gives "40%  -  12:05".
            ShowProgress(barText, ZenvinorUiTheme.TextColor, fraction, ZenvinorUiTheme.AccentColor,
                         String.Format("{0:0}%  -  {1}", fraction * 100, FormatDuration(DateTime.Now - progress.StartedAt)),
                         progress.LogFile)
            ' Remembers that a live run was seen, so the finished branch reacts to the end of the
            ' run only once.
            m_WasRunning = True
        ElseIf progress.Running Then
            Dim text As String = String.Format("{0} was interrupted ({1} of {2} project(s) done, last update {3}): the program or the service stopped during the run.",
                                               modeText, progress.Done, progress.Total, progress.UpdatedAt.ToString("ddd yyyy-MM-dd HH:mm", culture))
            ShowProgress(text, ZenvinorUiTheme.WarningColor, fraction, ZenvinorUiTheme.WarningColor, "interrupted", progress.LogFile)
        Else
            ' Success colour only when no project was left without a backup.
            Dim resultColor As Color = If(progress.NotBackedUp = 0, ZenvinorUiTheme.SuccessColor, ZenvinorUiTheme.WarningColor)
            Dim text As String = String.Format("Last run {0} ({1}): {2}", progress.FinishedAt.ToString("ddd yyyy-MM-dd HH:mm", culture), modeText.ToLowerInvariant(), progress.Result)
            ShowProgress(text, resultColor, 1,
                         resultColor, "took " & FormatDuration(progress.FinishedAt - progress.StartedAt),
                         progress.LogFile)
            ' Runs only on the change from running to finished in this session. BeginInvoke queues
            ' CheckUsersNow to run after the current message has been handled.
            If m_WasRunning Then
                m_WasRunning = False
                RefreshLastBackups()
                BeginInvoke(New Action(Sub() CheckUsersNow(True)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Text and tooltip are replaced only when the text changes, and the tooltip adds a log line
    ''' when a path is given. Colours, bar value and detail are set on every call.
    ''' </summary>
    Private Sub ShowProgress(text As String, textColor As Color, fraction As Double, barColor As Color, detail As String, logFile As String)
        If m_ProgressText.Text <> text Then
            m_ProgressText.Text = text
            m_ToolTip.SetToolTip(m_ProgressText, text &
                If(String.IsNullOrEmpty(logFile), String.Empty, Environment.NewLine & "Log: " & logFile))
        End If
        m_ProgressText.ForeColor = textColor
        m_ProgressBar.BarColor = barColor
        m_ProgressBar.Value = fraction
        m_ProgressDetail.Text = detail
    End Sub

    ''' <summary>
    ''' Matches the mode by prefix, ignoring case. An unknown non-empty mode is shown as it is, and
    ''' an empty one as "Run".
    ''' </summary>
    Private Shared Function GetShortMode(mode As String) As String
        If mode.StartsWith("Service", StringComparison.OrdinalIgnoreCase) Then Return "Service run"
        If mode.StartsWith("Manual", StringComparison.OrdinalIgnoreCase) Then Return "Manual run"
        If mode.StartsWith("Command", StringComparison.OrdinalIgnoreCase) Then Return "Command line run"
        Return If(mode.Length > 0, mode, "Run")
    End Function

    ''' <summary>
    ''' A negative span shows as zero. From one hour up, the hours are the floored TotalHours, so 26
    ''' hours gives "26:00:00" and 62 minutes 5 seconds gives "1:02:05". Below one hour the format
    ''' is "m:ss", for example "0:45".
    ''' </summary>
    Private Shared Function FormatDuration(duration As TimeSpan) As String
        If duration < TimeSpan.Zero Then duration = TimeSpan.Zero
        If duration.TotalHours >= 1 Then
            Return String.Format("{0}:{1:00}:{2:00}", CInt(Math.Floor(duration.TotalHours)), duration.Minutes, duration.Seconds)
        End If
        Return String.Format("{0}:{1:00}", duration.Minutes, duration.Seconds)
    End Function

    ''' <summary>
    ''' Builds seven day check boxes, Monday first, with the DayOfWeek kept in Tag. Each is added to
    ''' m_DayChecks, which GetCheckedDays, LoadIntoForm and UpdateNextRun read.
    ''' </summary>
    Private Function BuildDayChecks() As FlowLayoutPanel
        Dim panel As New FlowLayoutPanel()
        panel.WrapContents = False
        panel.AutoSize = True
        panel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        panel.Margin = New Padding(0)

        Dim dayNames() As String = {"Mo", "Tu", "We", "Th", "Fr", "Sa", "Su"}
        Dim dayValues() As DayOfWeek = {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                        DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}
        For i As Integer = 0 To dayValues.Length - 1
            Dim dayCheck As New CheckBox()
            PrepareCheck(dayCheck, dayNames(i))
            dayCheck.Tag = dayValues(i)
            dayCheck.Margin = New Padding(If(i = 0, 3, 0), 5, 2, 0)
            m_ToolTip.SetToolTip(dayCheck, "Start a night run on " & dayValues(i).ToString() & " at 'Start at'")
            ' This also fires when LoadIntoForm sets Checked, so the next-run label is
            ' recalculated during loading.
            AddHandler dayCheck.CheckedChanged, Sub(sender As Object, e As EventArgs) UpdateNextRun()
            m_DayChecks.Add(dayCheck)
            panel.Controls.Add(dayCheck)
        Next
        Return panel
    End Function

    ''' <summary>
    ''' Returns the days in the Monday-to-Sunday order in which the boxes were built.
    ''' </summary>
    Private Function GetCheckedDays() As List(Of DayOfWeek)
        Return m_DayChecks.Where(Function(dayCheck As CheckBox) dayCheck.Checked).
               Select(Function(dayCheck As CheckBox) CType(dayCheck.Tag, DayOfWeek)).
               ToList()
    End Function

    ''' <summary>
    ''' Previews the next night run from the current, unsaved field values. The early return skips
    ''' calls made before the day boxes exist.
    ''' </summary>
    Private Sub UpdateNextRun()
        If m_DayChecks.Count = 0 Then Return

        Dim settings As BackupSettings = CollectSettings()
        ' An empty string means the schedule passed validation. Otherwise the problem text is
        ' shown instead of a date.
        Dim problem As String = ValidateSchedule(settings)
        If problem.Length > 0 Then
            m_NextRunLabel.Text = problem
            m_NextRunLabel.ForeColor = ZenvinorUiTheme.WarningColor
            Return
        End If

        Dim nextRun As RunPlan
        Try
            ' A scheduler exception is shown in the label instead of escaping the event handler.
            nextRun = ProjectScheduler.GetNext(settings, DateTime.Now)
        Catch ex As Exception
            m_NextRunLabel.Text = "Schedule error: " & ex.Message
            m_NextRunLabel.ForeColor = ZenvinorUiTheme.WarningColor
            Return
        End Try

        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If nextRun Is Nothing Then
            m_NextRunLabel.Text = "No run planned"
            m_NextRunLabel.ForeColor = ZenvinorUiTheme.WarningColor
        Else
            m_NextRunLabel.Text = nextRun.RunAt.ToString("ddd yyyy-MM-dd HH:mm", culture) &
                                  ", waits until " & nextRun.Deadline.ToString("ddd HH:mm", culture)
            m_NextRunLabel.ForeColor = ZenvinorUiTheme.AccentHoverColor
        End If
        ' The tooltip is cleared when no run is planned.
        m_ToolTip.SetToolTip(m_NextRunLabel, If(nextRun Is Nothing, String.Empty, "Next night run: " & nextRun.Describe()))
    End Sub

    ''' <summary>
    ''' Adds a 26-pixel row whose section label spans all three columns, then moves m_NextRow on.
    ''' </summary>
    Private Sub AddSectionRow(table As TableLayoutPanel, title As String)
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        Dim label As Label = ZenvinorUiTheme.CreateSectionLabel(title)
        label.Dock = DockStyle.Fill
        table.Controls.Add(label, 0, m_NextRow)
        table.SetColumnSpan(label, 3)
        m_NextRow += 1
    End Sub

    ''' <summary>
    ''' Places the label in column 0 (skipped for empty text), the field in column 1 and the
    ''' optional extra control in column 2. Text boxes and combo boxes are anchored on both sides so
    ''' they stretch with the column. Other controls keep their own width.
    ''' </summary>
    Private Sub AddFieldRow(table As TableLayoutPanel, labelText As String, field As Control, extra As Control, Optional height As Integer = 30)
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        If labelText.Length > 0 Then
            Dim label As New Label()
            label.Text = labelText
            label.Dock = DockStyle.Fill
            label.TextAlign = ContentAlignment.MiddleLeft
            label.ForeColor = ZenvinorUiTheme.TextColor
            table.Controls.Add(label, 0, m_NextRow)
        End If
        If TypeOf field Is TextBox OrElse TypeOf field Is ComboBox Then
            field.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Else
            field.Anchor = AnchorStyles.Left
        End If
        table.Controls.Add(field, 1, m_NextRow)
        If extra IsNot Nothing Then
            extra.Anchor = AnchorStyles.Left
            table.Controls.Add(extra, 2, m_NextRow)
        End If
        m_NextRow += 1
    End Sub

    ''' <summary>
    ''' Lays the controls out in one non-wrapping, auto-sized row. Labels get a 7-pixel top margin
    ''' so their text lines up with the inputs, while check boxes and buttons keep the margins they
    ''' already have.
    ''' </summary>
    Private Shared Function CreateInlineRow(ParamArray controls() As Control) As FlowLayoutPanel
        Dim panel As New FlowLayoutPanel()
        panel.WrapContents = False
        panel.AutoSize = True
        panel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        panel.Margin = New Padding(0)
        For Each item As Control In controls
            If TypeOf item Is Label Then
                item.Dock = DockStyle.None
                item.AutoSize = True
                item.Margin = New Padding(8, 7, 0, 0)
            ElseIf Not (TypeOf item Is CheckBox) AndAlso Not (TypeOf item Is Button) Then
                item.Margin = New Padding(3, 3, 0, 0)
            End If
            panel.Controls.Add(item)
        Next
        Return panel
    End Function

    ''' <summary>
    ''' The button is also added to m_ActionButtons, so code working on that list covers it.
    ''' </summary>
    Private Function CreateSmallButton(text As String, tip As String) As Button
        Dim button As Button = ZenvinorUiTheme.CreateButton(text, False)
        button.Width = 34
        button.Margin = New Padding(6, 0, 0, 0)
        m_ToolTip.SetToolTip(button, tip)
        m_ActionButtons.Add(button)
        Return button
    End Function

    Private Shared Sub PrepareNumeric(box As NumericUpDown, minimum As Integer, maximum As Integer, width As Integer)
        box.Minimum = minimum
        box.Maximum = maximum
        box.Width = width
        box.TextAlign = HorizontalAlignment.Right
    End Sub

    Private Shared Sub PrepareCheck(check As CheckBox, text As String)
        check.Text = text
        check.AutoSize = True
        check.ForeColor = ZenvinorUiTheme.TextColor
        check.Margin = New Padding(3, 4, 0, 0)
    End Sub

    ''' <summary>
    ''' Stores the settings in m_LoadedSettings before anything else, because CollectSettings and
    ''' ProtectPasswordIfChanged read them later.
    ''' </summary>
    Private Sub LoadIntoForm(settings As BackupSettings)
        m_LoadedSettings = settings

        m_ProjectList.BeginUpdate()
        m_ProjectList.Items.Clear()
        For Each projectPath As String In settings.Projects
            AddProjectItem(projectPath)
        Next
        m_ProjectList.EndUpdate()

        m_DestinationBox.Text = settings.DestinationFolder
        ' ClampDecimal keeps a stored value outside the box's range from raising an exception when
        ' assigned to NumericUpDown.Value.
        m_KeepBox.Value = ClampDecimal(m_KeepBox, settings.KeepBackups)
        m_SameNameCheck.Checked = settings.SameFileName
        m_ProjectSchedules.Clear()
        m_ProjectSchedules.AddRange(settings.ProjectSchedules)
        ' Hours (index 1) are chosen only for a positive multiple of 60. For example, 120 shows as
        ' 2 hours, while 90 and 0 stay in minutes.
        m_RepeatUnit.SelectedIndex = If(settings.RepeatMinutes > 0 AndAlso settings.RepeatMinutes Mod 60 = 0, 1, 0)
        m_RepeatBox.Value = ClampDecimal(m_RepeatBox, If(m_RepeatUnit.SelectedIndex = 1, settings.RepeatMinutes \ 60, settings.RepeatMinutes))
        ' The enum values are used directly as combo indexes, so the item order must match the
        ' enum order.
        m_MethodCombo.SelectedIndex = CInt(settings.BackupMethod)
        m_SubfolderCheck.Checked = settings.SubfolderPerProject
        m_ExternalDocsCheck.Checked = settings.IncludeExternalDocuments
        m_ImagesCheck.Checked = settings.IncludeImages
        m_EplanSelectionCombo.SelectedIndex = CInt(settings.EplanSelection)
        m_EplanExeBox.Text = settings.EplanExecutable
        m_VariantBox.Text = settings.EplanVariant
        m_TimeoutBox.Value = ClampDecimal(m_TimeoutBox, settings.EplanTimeoutMinutes)
        m_RunModeCombo.SelectedIndex = CInt(settings.RunMode)
        m_TaskAccountCombo.SelectedIndex = CInt(settings.TaskAccount)
        m_RunAsUserBox.Text = If(settings.TaskAccount = TaskAccountKind.SpecificUser, settings.RunAsUser, String.Empty)
        m_TaskWakeCheck.Checked = settings.TaskWakeToRun
        m_FirstRunBox.Text = settings.FirstRunDate

        ' Each change to Checked here fires UpdateNextRun.
        Dim loadedDays As List(Of DayOfWeek) = settings.GetRunDays()
        For Each dayCheck As CheckBox In m_DayChecks
            dayCheck.Checked = loadedDays.Contains(CType(dayCheck.Tag, DayOfWeek))
        Next
        m_StartTimeBox.Text = settings.StartTime
        m_StopAtBox.Text = settings.StopWaitingAt
        m_RetryBox.Value = ClampDecimal(m_RetryBox, settings.RetryIntervalMinutes)
        m_MailCheck.Checked = settings.MailEnabled
        m_MailSuccessCheck.Checked = settings.MailOnSuccess
        m_SmtpServerBox.Text = settings.SmtpServer
        m_SmtpPortBox.Value = ClampDecimal(m_SmtpPortBox, settings.SmtpPort)
        m_SmtpSslCheck.Checked = settings.SmtpSsl
        m_SmtpUserBox.Text = settings.SmtpUser
        ' The stored password may not decrypt on another computer. The box is then left empty and
        ' the log asks for the password again.
        Try
            m_SmtpPasswordBox.Text = settings.GetSmtpPassword()
        Catch ex As Exception
            m_SmtpPasswordBox.Text = String.Empty
            AppendLog("WARNING: the stored SMTP password could not be decrypted on this computer (" & ex.Message & "); enter it again.")
        End Try
        m_MailFromBox.Text = settings.MailFrom
        m_MailToBox.Text = String.Empty
        m_MailToList.Items.Clear()
        ' The stored MailTo string is split into list entries, and the typed-address box starts
        ' empty.
        m_MailToList.Items.AddRange(BackupEngine.SplitMailAddresses(settings.MailTo).Cast(Of Object)().ToArray())

        ' Dependent views are refreshed only after every field has been set.
        UpdateDependentFields()
        RefreshLastBackups()
        RefreshProjectVersions()
        UpdateCount()
        RefreshProjectSchedules()
    End Sub

    ''' <summary>
    ''' For example, with Minimum 1 and Maximum 100, a value of 500 gives 100 and -3 gives 1.
    ''' </summary>
    Private Shared Function ClampDecimal(box As NumericUpDown, value As Integer) As Decimal
        Return Math.Max(box.Minimum, Math.Min(box.Maximum, CDec(value)))
    End Function

    ''' <summary>
    ''' Builds a new BackupSettings from the controls and leaves m_LoadedSettings unchanged. Project
    ''' paths come from each list item's Tag.
    ''' </summary>
    Private Function CollectSettings() As BackupSettings
        Dim settings As New BackupSettings()
        For Each item As ListViewItem In m_ProjectList.Items
            settings.Projects.Add(CStr(item.Tag))
        Next
        settings.DestinationFolder = m_DestinationBox.Text.Trim()
        settings.KeepBackups = Convert.ToInt32(m_KeepBox.Value)
        settings.SameFileName = m_SameNameCheck.Checked
        ' Reverses the unit choice made in LoadIntoForm. For example, 2 in hours is stored as 120
        ' minutes.
        settings.RepeatMinutes = Convert.ToInt32(m_RepeatBox.Value) * If(m_RepeatUnit.SelectedIndex = 1, 60, 1)
        ' Only schedules accepted by ProjectScheduler.IsUseful are saved.
        settings.ProjectSchedules.AddRange(m_ProjectSchedules.Where(AddressOf ProjectScheduler.IsUseful))
        ' Math.Max maps a missing combo selection (-1) to the first enum value.
        settings.BackupMethod = CType(Math.Max(0, m_MethodCombo.SelectedIndex), BackupMethodKind)
        settings.SubfolderPerProject = m_SubfolderCheck.Checked
        settings.IncludeExternalDocuments = m_ExternalDocsCheck.Checked
        settings.IncludeImages = m_ImagesCheck.Checked
        settings.EplanSelection = CType(Math.Max(0, m_EplanSelectionCombo.SelectedIndex), EplanSelectionKind)
        settings.EplanExecutable = m_EplanExeBox.Text.Trim()
        settings.EplanVariant = m_VariantBox.Text.Trim()
        settings.EplanTimeoutMinutes = Convert.ToInt32(m_TimeoutBox.Value)
        settings.RunMode = CType(Math.Max(0, m_RunModeCombo.SelectedIndex), RunModeKind)
        settings.TaskAccount = CType(Math.Max(0, m_TaskAccountCombo.SelectedIndex), TaskAccountKind)
        Select Case settings.TaskAccount
            ' For the current user, the account name is read at collection time rather than from a
            ' field.
            Case TaskAccountKind.CurrentUser : settings.RunAsUser = RunAccount.GetCurrentUserName()
            Case TaskAccountKind.SpecificUser : settings.RunAsUser = m_RunAsUserBox.Text.Trim()
            Case Else : settings.RunAsUser = String.Empty
        End Select
        settings.TaskWakeToRun = m_TaskWakeCheck.Checked
        settings.FirstRunDate = m_FirstRunBox.Text.Trim()
        ' When no day is checked, the literal "None" is stored.
        settings.RunDays = If(GetCheckedDays().Count = 0, "None", BackupSettings.FormatRunDays(GetCheckedDays()))
        settings.StartTime = m_StartTimeBox.Text.Trim()
        settings.StopWaitingAt = m_StopAtBox.Text.Trim()
        settings.RetryIntervalMinutes = Convert.ToInt32(m_RetryBox.Value)
        ' ConfirmSeconds has no field here. It is carried over from the loaded settings, or else
        ' keeps the new object's default.
        settings.ConfirmSeconds = If(m_LoadedSettings Is Nothing, settings.ConfirmSeconds, m_LoadedSettings.ConfirmSeconds)
        settings.MailEnabled = m_MailCheck.Checked
        settings.MailOnSuccess = m_MailSuccessCheck.Checked
        settings.SmtpServer = m_SmtpServerBox.Text.Trim()
        settings.SmtpPort = Convert.ToInt32(m_SmtpPortBox.Value)
        settings.SmtpSsl = m_SmtpSslCheck.Checked
        settings.SmtpUser = m_SmtpUserBox.Text.Trim()
        settings.SmtpPasswordProtected = ProtectPasswordIfChanged(m_SmtpPasswordBox.Text)
        settings.MailFrom = m_MailFromBox.Text.Trim()
        ' Addresses in the list and any address still typed in the box are joined with ";", split
        ' again by SplitMailAddresses, and rejoined with "; ". A pending typed address is
        ' therefore saved too.
        settings.MailTo = String.Join("; ", BackupEngine.SplitMailAddresses(
            String.Join(";", m_MailToList.Items.Cast(Of Object)().Select(Function(item As Object) CStr(item))) & ";" & m_MailToBox.Text))
        Return settings
    End Function

    ''' <summary>
    ''' Returns the saved protected value when the text equals the decrypted saved password, so an
    ''' unchanged password is not encrypted again. Otherwise the text is encrypted through a
    ''' temporary BackupSettings.
    ''' </summary>
    Private Function ProtectPasswordIfChanged(password As String) As String
        Try
            If m_LoadedSettings IsNot Nothing AndAlso
               String.Equals(m_LoadedSettings.GetSmtpPassword(), password, StringComparison.Ordinal) Then
                Return m_LoadedSettings.SmtpPasswordProtected
            End If
        Catch
            ' If the saved password cannot be read, the password is encrypted anew.
        End Try

        Dim passwordSettings As New BackupSettings()
        passwordSettings.SetSmtpPassword(password)
        Return passwordSettings.SmtpPasswordProtected
    End Function

    ''' <summary>
    ''' Joins the run mode, account, wake flag, days, times, first run date and timeout with "|".
    ''' Comparing the keys of two settings shows whether any of these fields differs.
    ''' </summary>
    Private Shared Function GetTaskScheduleKey(settings As BackupSettings) As String
        Return String.Join("|", settings.RunMode.ToString(), settings.TaskAccount.ToString(), settings.RunAsUser,
            settings.TaskWakeToRun.ToString(), settings.RunDays, settings.StartTime, settings.FirstRunDate,
            settings.StopWaitingAt, settings.EplanTimeoutMinutes.ToString())
    End Function

    ''' <summary>
    ''' Local System gets a fixed name. Every other account kind is described by
    ''' RunAccount.GetEffectiveAccount.
    ''' </summary>
    Private Shared Function DescribeAccount(settings As BackupSettings) As String
        If settings.TaskAccount = TaskAccountKind.LocalSystem Then Return "Local System"
        Return RunAccount.GetEffectiveAccount(settings)
    End Function

End Class
