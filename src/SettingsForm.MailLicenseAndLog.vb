' Covers the settings window's test mail, license display, keyboard shortcuts, close handling and
' activity log, plus the comparer that sorts the project list. SendTestMail checks the on-screen
' settings, builds a plain body and an HTML report, and sends them on a background thread. Log
' lines and the single TestMailFinished call come back to the UI thread through BeginInvoke. The
' m_Busy and m_TestMailSending flags are shared with FormClosingHandler, which refuses to close
' while either is set. Every log line is kept in m_LogLines with its classified kind, and the log
' box shows only lines at or below the level chosen in the combo, which is stored in the current
' user's registry.
Option Strict On
Option Explicit On
Option Infer On

Imports Microsoft.Win32

Partial Public Class SettingsForm
    Inherits Form

    '*****************************************************************************************************************************
    '** Test mail and license
    '*****************************************************************************************************************************

    Private Sub SendTestMail()

        ' The settings are captured once here, and the worker thread and TestMailFinished both use
        ' this same object.
        Dim settings As BackupSettings = CollectSettings()
        Dim problem As String = BackupEngine.GetMailProblem(settings)
        ' GetMailProblem returns an empty string when nothing blocks sending, and any other text
        ' aborts before the button and cursor are changed.
        If problem.Length > 0 Then
            MessageBox.Show(Me, "The test mail cannot be sent: " & problem & ".", "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim subject As String = "[CalnoVik] Test mail - " & Environment.MachineName
        Dim body As String = "This is a test mail of Auto Backup " & GetType(SettingsForm).Assembly.GetName().Version.ToString() & "." & Environment.NewLine &
            "If you receive it, the report mails after each backup run arrive too." & Environment.NewLine &
            Environment.NewLine &
            "Computer:     " & Environment.MachineName & Environment.NewLine &
            "Sent by:      " & Environment.UserDomainName & "\" & Environment.UserName & " (settings window)" & Environment.NewLine &
            "Sent at:      " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & Environment.NewLine &
            "SMTP server:  " & settings.SmtpServer & ":" & settings.SmtpPort.ToString() & If(settings.SmtpSsl, " (SSL)", String.Empty) & Environment.NewLine &
            "SMTP login:   " & If(settings.SmtpUser.Length > 0, settings.SmtpUser, "Windows account of the backup run") & Environment.NewLine &
            "Projects:     " & settings.Projects.Count.ToString() & Environment.NewLine &
            "License:      " & If(m_License Is Nothing, "-", m_License.Describe()) & Environment.NewLine &
            Environment.NewLine &
            "Created by ZenviNor"

        'The same HTML report as after a backup run, for all configured projects, with the newest backup file each.
        Dim report As New ReportMail.RunReport() With {
            .IsTest = True,
            .AllSucceeded = True,
            .Computer = Environment.MachineName,
            .Account = Environment.UserDomainName & "\" & Environment.UserName & " (settings window)",
            .Mode = "test mail",
            .ProgramVersion = GetType(SettingsForm).Assembly.GetName().Version.ToString(),
            .Destination = settings.DestinationFolder,
            .MethodText = BackupEngine.DescribeMethod(settings.BackupMethod),
            .LicenseText = If(m_License Is Nothing, String.Empty, m_License.Describe())}
        ' Each configured project gets one report row. Date.MinValue stands in for the newest
        ' backup time when FindLatestBackup returns Nothing for that project.
        For Each project As String In settings.Projects
            Dim newest As IO.FileInfo = BackupEngine.FindLatestBackup(settings, project)
            report.Rows.Add(New ReportMail.ProjectRow() With {.ProjectFile = project, .NewestBackup = If(newest Is Nothing, Date.MinValue, newest.LastWriteTime)})
        Next
        Dim reportHtml As String = ReportMail.BuildHtml(report)

        ' The button is disabled and the flag set before the thread starts, so a second click
        ' cannot start a parallel send and FormClosingHandler refuses to close. TestMailFinished
        ' resets both.
        m_TestMailButton.Enabled = False
        m_TestMailSending = True
        Me.UseWaitCursor = True
        SetStatus("Sending test mail to " & settings.MailTo & " via " & settings.SmtpServer & "...")
        AppendLog("--- Test mail ---")
        Dim worker As New Threading.Thread(Sub()
                                               Dim failure As Exception = Nothing
                                               Try
                                                   ' SendMail runs on the worker thread. Its per-line
                                                   ' callback posts each line back with BeginInvoke
                                                   ' because AppendLog writes to the log box, which
                                                   ' belongs to the UI thread.
                                                   BackupEngine.SendMail(settings, subject, body, Sub(line As String) Me.BeginInvoke(New Action(Sub() AppendLog(line))), reportHtml, Nothing, Nothing)
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                               ' The exception is captured rather than rethrown, so
                                               ' exactly one TestMailFinished call reaches the UI
                                               ' thread whether sending succeeded or failed.
                                               Me.BeginInvoke(New Action(Sub() TestMailFinished(settings, failure)))
                                           End Sub)
        ' As a background thread it does not keep the process alive after the last foreground
        ' thread ends.
        worker.IsBackground = True
        worker.Start()

    End Sub

    Private Sub TestMailFinished(settings As BackupSettings, failure As Exception)

        m_TestMailSending = False
        Me.UseWaitCursor = False
        ' The button is re-enabled only while the mail check box is ticked, not simply restored to
        ' its state before sending.
        m_TestMailButton.Enabled = m_MailCheck.Checked
        If failure Is Nothing Then
            AppendLog("Test mail sent to " & settings.MailTo & ".")
            SetStatus("Test mail sent to " & settings.MailTo & ".")
            MessageBox.Show(Me, "Test mail sent to " & settings.MailTo & "." & Environment.NewLine & Environment.NewLine &
                "Check the inbox (and the spam folder)." &
                If(settings.SmtpUser.Length = 0,
                   Environment.NewLine & Environment.NewLine & "Note: without SMTP user name the mail server is signed in to with the Windows account. This test used your account; the service or the scheduled task uses its own account.",
                   String.Empty),
                "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' This walks the InnerException chain and keeps each distinct message once. For example,
        ' an outer send failure wrapping a socket error gives two lines. Because failure is not
        ' Nothing, the list holds at least one entry, so messages.Last() (the innermost message)
        ' can be shown in the status bar.
        Dim messages As New List(Of String)()
        Dim inner As Exception = failure
        Do While inner IsNot Nothing
            If Not messages.Contains(inner.Message) Then
                messages.Add(inner.Message)
            End If
            inner = inner.InnerException
        Loop

        AppendLog("ERROR: test mail not sent: " & BackupEngine.DescribeMailFailure(failure))
        AppendLog("Mail error details: " & failure.ToString())
        SetStatus("Test mail NOT sent: " & messages.Last())
        MessageBox.Show(Me, "The test mail could not be sent: " & BackupEngine.DescribeMailFailure(failure) & Environment.NewLine & Environment.NewLine &
            String.Join(Environment.NewLine, messages) & Environment.NewLine & Environment.NewLine &
            "Server: " & settings.SmtpServer & ":" & settings.SmtpPort.ToString() & If(settings.SmtpSsl, " (SSL)", " (no SSL)") & Environment.NewLine &
            "Login: " & If(settings.SmtpUser.Length > 0, settings.SmtpUser, "Windows account " & Environment.UserDomainName & "\" & Environment.UserName) & Environment.NewLine &
            "From: " & settings.MailFrom & Environment.NewLine &
            "To: " & settings.MailTo,
            "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Sub

    Private Sub RefreshLicense()

        ' The label colour follows the state: trial gets the info colour, and licensed gets the
        ' muted colour unless it is in grace. Licensed in grace and any other state get the
        ' warning colour.
        m_License = LicenseService.GetLicense(True)
        m_LicenseLabel.Text = "License: " & m_License.Describe()
        Select Case m_License.State
            Case LicenseState.Trial
                m_LicenseLabel.ForeColor = ZenvinorUiTheme.InfoColor
            Case LicenseState.Licensed
                m_LicenseLabel.ForeColor = If(m_License.InGrace, ZenvinorUiTheme.WarningColor, ZenvinorUiTheme.MutedTextColor)
            Case Else
                m_LicenseLabel.ForeColor = ZenvinorUiTheme.WarningColor
        End Select

    End Sub

    Private Sub ShowLicenseDialog()

        ' Only a change in the Describe() text after the dialog closes triggers the log line, the
        ' count update and the project version refresh. A dialog closed without changes leaves
        ' everything as it was.
        Dim before As String = m_License.Describe()
        LicenseDialog.Open(Me)
        RefreshLicense()
        If m_License.Describe() <> before Then
            AppendLog("License: " & m_License.Describe())
            UpdateCount()
            RefreshProjectVersions()
            SetStatus("License: " & m_License.Describe() & ". The service and the scheduled task use it from their next run.")
        End If

    End Sub

    '*****************************************************************************************************************************
    '** Form events
    '*****************************************************************************************************************************

    Private Sub FormShown(sender As Object, e As EventArgs)

        Try
            ' The splitter is capped at 300 and at whatever still leaves Panel2MinSize plus the
            ' splitter width, but it is never below Panel1MinSize. For example, a height of 500
            ' with Panel2MinSize 25 and SplitterWidth 4 gives Min(300, 471) = 300. The empty Catch
            ' ignores the exception raised when even Panel1MinSize does not fit.
            m_ProjectSplit.SplitterDistance = Math.Max(m_ProjectSplit.Panel1MinSize, Math.Min(300, m_ProjectSplit.Height - m_ProjectSplit.Panel2MinSize - m_ProjectSplit.SplitterWidth))
        Catch
        End Try
        UpdateNextRun()
        FitLastColumn()
        Me.ActiveControl = m_ProjectList
        OnProgressTick()
        ' CheckUsersNow(True) is posted with BeginInvoke, so it runs only after this Shown handler
        ' has returned.
        Me.BeginInvoke(New Action(Sub() CheckUsersNow(True)))

    End Sub

    Private Sub FormKeyDown(sender As Object, e As KeyEventArgs)

        ' F1 opens help, F5 rechecks users, Ctrl+S saves and Ctrl+R runs a backup.
        ' SuppressKeyPress keeps the key from also reaching the focused control, which F5 does not
        ' set.
        If e.KeyCode = Keys.F1 Then
            ShowLocalHelp()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        If e.KeyCode = Keys.F5 Then
            CheckUsersNow(False)
            e.Handled = True
            Return
        End If
        If e.Control AndAlso e.KeyCode = Keys.S Then
            SaveSettings(True)
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        If e.Control AndAlso e.KeyCode = Keys.R Then
            RunBackupNow()
            e.Handled = True
            e.SuppressKeyPress = True
        End If

    End Sub

    Private Sub FormClosingHandler(sender As Object, e As FormClosingEventArgs)

        ' While an action or a test mail runs, every close is refused, whatever the close reason.
        If m_Busy OrElse m_TestMailSending Then
            e.Cancel = True
            SetStatus("Wait until the running action has finished.")
            Return
        End If

        ' Cancel keeps the form open, and so does Yes when SaveSettings(False) reports failure. No
        ' closes and discards the changes.
        If HasUnsavedChanges() Then
            Dim answer As DialogResult = MessageBox.Show(Me, "Save the changed settings before closing?", "Auto Backup", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If answer = DialogResult.Cancel OrElse (answer = DialogResult.Yes AndAlso Not SaveSettings(False)) Then
                e.Cancel = True
                Return
            End If
        End If

        ' A user close needs an explicit Yes, since the default button is No. Other close reasons
        ' skip the question and go straight to stopping the run.
        If m_WindowRunActive Then
            If e.CloseReason = CloseReason.UserClosing AndAlso
                MessageBox.Show(Me, "A scheduled backup run of this window is active." & Environment.NewLine & Environment.NewLine & "Stop the run and close the window?",
                                "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
                Return
            End If
            SetStatus("Stopping the backup run...")
            Me.UseWaitCursor = True
            ' The worker is signalled and then waited for up to 90000 ms (90 seconds). Join simply
            ' returns after that time, and the form still closes.
            m_WindowRunCancel.Set()
            If m_WindowRunWorker IsNot Nothing Then
                m_WindowRunWorker.Join(90000)
            End If
            m_WindowRunActive = False
            Return
        End If

        ' The warning about missed schedules appears only for a user close in window run mode with
        ' a readable next plan. If GetNext throws or returns Nothing, the window closes without
        ' asking.
        If e.CloseReason = CloseReason.UserClosing AndAlso m_LoadedSettings IsNot Nothing AndAlso m_LoadedSettings.RunMode = RunModeKind.Window Then
            Dim plan As RunPlan = Nothing
            Try
                plan = ProjectScheduler.GetNext(m_LoadedSettings, Date.Now)
            Catch ex As Exception
                AppendLog("ERROR reading the next schedule while closing: " & ex.ToString())
            End Try
            If plan IsNot Nothing AndAlso
                MessageBox.Show(Me, "'Run as' is set to 'This window': no backup starts while it is closed." & Environment.NewLine &
                                "Next run: " & plan.Describe() & Environment.NewLine & Environment.NewLine &
                                "Close the window anyway? (Minimise it to keep the schedule.)",
                                "Auto Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
            End If
        End If

    End Sub

    '*****************************************************************************************************************************
    '** Status and log
    '*****************************************************************************************************************************

    Private Sub SetBusy(busy As Boolean)

        ' Busy mode disables every button in m_ActionButtons and sets m_Busy, which
        ' FormClosingHandler checks to refuse closing.
        m_Busy = busy
        Me.UseWaitCursor = busy
        Me.Cursor = If(busy, Cursors.WaitCursor, Cursors.Default)
        For Each actionButton As Button In m_ActionButtons
            actionButton.Enabled = Not busy
        Next

    End Sub

    Private Sub SetStatus(message As String)
        m_StatusLabel.Text = Date.Now.ToString("HH:mm:ss") & "  " & message
    End Sub

    Private Sub AppendLog(message As String)
        AppendRawLog("[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " & message)
    End Sub

    Private Sub AppendRawLog(text As String)

        Dim newLines As New List(Of ActivityLogLine)()
        Dim visible As List(Of ActivityLogLine)
        ' The text is split on CRLF and on LF, and TrimEnd removes any leftover CR. Classify
        ' receives the previous line's kind, so a line's kind can depend on the line before it.
        ' m_LastLogKind carries that kind across calls.
        Dim parts As String() = text.Split(New String() {Environment.NewLine, vbLf}, StringSplitOptions.None)
        For Each part As String In parts
            Dim lineText As String = part.TrimEnd(ControlChars.Cr)
            m_LastLogKind = ActivityLog.Classify(lineText, m_LastLogKind)
            newLines.Add(New ActivityLogLine() With {.Text = lineText, .Kind = m_LastLogKind})
        Next
        m_LogLines.AddRange(newLines)

        ' Beyond 30000 lines the list is cut back to the newest 20000 and the whole box is
        ' redrawn. For example, 30001 lines lose the oldest 10001, and the 10000-line gap keeps
        ' this from happening on every call.
        If m_LogLines.Count > 30000 Then
            m_LogLines.RemoveRange(0, m_LogLines.Count - 20000)
            RenderLog()
            Return
        End If

        Dim level As ActivityLevel = GetLogLevel()
        ' Only lines whose level is at or below the selected level are appended. Hidden lines stay
        ' in m_LogLines and reappear when RenderLog runs at a higher level.
        visible = newLines.Where(Function(line) line.Level <= level).ToList()
        If visible.Count <> 0 Then
            ' The caret is moved to the end so SelectedRtf inserts the new lines there instead of
            ' replacing a user selection. The caret is then moved to the end again so the view
            ' scrolls to the newest line.
            m_LogBox.Select(m_LogBox.TextLength, 0)
            m_LogBox.SelectedRtf = ActivityLog.ToRtf(visible, m_LogBox.Font.Name, m_LogBox.Font.Size)
            m_LogBox.Select(m_LogBox.TextLength, 0)
            m_LogBox.ScrollToCaret()
        End If

    End Sub

    Private Sub RenderLog()

        Dim level As ActivityLevel = GetLogLevel()
        ' RenderLog rebuilds the whole box from m_LogLines, and is used after trimming and after a
        ' level change.
        m_LogBox.Rtf = ActivityLog.ToRtf(m_LogLines.Where(Function(line) line.Level <= level), m_LogBox.Font.Name, m_LogBox.Font.Size)
        m_LogBox.Select(m_LogBox.TextLength, 0)
        m_LogBox.ScrollToCaret()

    End Sub

    Private Function GetLogLevel() As ActivityLevel

        ' The combo's index maps directly onto the ActivityLevel values, and with no selection the
        ' level falls back to Normal.
        If m_LogLevelCombo.SelectedIndex >= 0 Then
            Return CType(m_LogLevelCombo.SelectedIndex, ActivityLevel)
        End If
        Return ActivityLevel.Normal

    End Function

    Private Sub LogLevelChanged()

        RenderLog()
        SetStatus("Log level: " & m_LogLevelCombo.Text & ". The log files always contain every line.")
        ' Registry errors are ignored, so a failed write still leaves the new level active for
        ' this session.
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(LogLevelRegistryKey)
                key.SetValue("ActivityLogLevel", m_LogLevelCombo.SelectedIndex, RegistryValueKind.DWord)
            End Using
        Catch
        End Try

    End Sub

    Private Shared Function LoadLogLevel() As Integer

        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(LogLevelRegistryKey)
                If key IsNot Nothing Then
                    Dim value As Object = key.GetValue("ActivityLogLevel")
                    ' Only an Integer from 0 up to, but not including, LevelTexts.Length is
                    ' accepted. Any other stored value, or a missing key, falls through to Normal.
                    If TypeOf value Is Integer AndAlso CInt(value) >= 0 AndAlso CInt(value) < ActivityLog.LevelTexts.Length Then
                        Return CInt(value)
                    End If
                End If
            End Using
        Catch
        End Try
        ' Default level used when no valid stored value exists.
        Return CInt(ActivityLevel.Normal)

    End Function

    '*****************************************************************************************************************************
    '** Project list sorting
    '*****************************************************************************************************************************

    Private NotInheritable Class ProjectListComparer
        Implements IComparer

        Private ReadOnly m_Owner As SettingsForm

        Public Sub New(owner As SettingsForm)
            m_Owner = owner
        End Sub

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

            Dim firstItem As ListViewItem = DirectCast(x, ListViewItem)
            Dim secondItem As ListViewItem = DirectCast(y, ListViewItem)
            ' The column and direction are read from the owner on every comparison, so changing
            ' m_SortColumn or m_SortDescending and sorting again takes effect without a new
            ' comparer.
            Dim column As Integer = m_Owner.m_SortColumn
            ' An item without that subitem compares as an empty string. Ordinal ignore-case
            ' comparison puts text such as "10" before "9".
            Dim firstText As String = If(column < firstItem.SubItems.Count, firstItem.SubItems(column).Text, String.Empty)
            Dim secondText As String = If(column < secondItem.SubItems.Count, secondItem.SubItems(column).Text, String.Empty)
            Dim result As Integer = String.Compare(firstText, secondText, StringComparison.OrdinalIgnoreCase)
            If Not m_Owner.m_SortDescending Then
                Return result
            End If
            Return -result

        End Function

    End Class

End Class
