Imports System.Drawing
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

''' <summary>The settings window's jobs, through the window as the program opens it.</summary>
Public Class WindowTests
    ''' <summary>
    ''' Settings are written first and the window is opened afterwards, so every control checked
    ''' here shows values loaded from that file. The same settings object is then passed to
    ''' ProjectScheduler.GetNext, and the label is expected to agree with its result.
    ''' </summary>
    <Fact>
    Public Sub TheWindowOpensWithTheSavedSettingsAndItsNextRun()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Saved.elk")
        Dim settings As BackupSettings = WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"),
            "RunMode=Window", "StartTime=21:30", "StopWaitingAt=05:00", "RunDays=Mon,Wed", "KeepBackups=7")
        Using window As SettingsForm = OpenWindow()
            Assert.Equal(Path.Combine(data, "backups"), Field(Of TextBox)(window, "m_DestinationBox").Text)
            Assert.Equal(project, CStr(Field(Of ListView)(window, "m_ProjectList").Items(0).Tag))
            ' Other tests in this class set this combo with CInt of a RunModeKind value, so its
            ' indexes follow that enum; 2 is the position expected for RunMode=Window.
            Assert.Equal(2, Field(Of ComboBox)(window, "m_RunModeCombo").SelectedIndex)
            ' NumericUpDown.Value is a Decimal, so the expected 7 is written as the Decimal
            ' literal 7D to compare equal.
            Assert.Equal(7D, Field(Of NumericUpDown)(window, "m_KeepBox").Value)
            ' A window that has just loaded its settings must not report changes, or closing it
            ' would ask about saving.
            Assert.False(CBool(CallPrivate(window, "HasUnsavedChanges")))
            Assert.StartsWith("License: Trial", Field(Of Label)(window, "m_LicenseLabel").Text)
            Dim nextRun As RunPlan = ProjectScheduler.GetNext(settings, Date.Now)
            ' Only the start of the label is compared: the run time in the invariant "ddd
            ' yyyy-MM-dd HH:mm" form, then ", waits until ". The rest of the label is left free.
            Assert.StartsWith(nextRun.RunAt.ToString("ddd yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) & ", waits until ", Field(Of Label)(window, "m_NextRunLabel").Text)
            ' With RunDays=Mon,Wed, the planned run may fall only on a Monday or a Wednesday.
            Assert.True({DayOfWeek.Monday, DayOfWeek.Wednesday}.Contains(nextRun.RunAt.DayOfWeek))
            Assert.StartsWith("This window: keep it open  -  next run ", Field(Of Label)(window, "m_ServiceLabel").Text)
        End Using
        ' Started without a command, the program keeps its window open instead of ending as a service.
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(RunFolder, "AutoBackupAtNight.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = RunFolder})
            ' WaitForExit returning False after 8 seconds means the process is still running. Kill
            ' then ends it, so it does not outlive the test.
            Assert.False(program.WaitForExit(8000))
            program.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub AddedProjectsShowTheirEplanVersionLastBackupAndSchedule()
        Dim data As String = NewDataFolder()
        Dim exact As String = MakeProject(data, "Exact.elk", "2024.0.3")
        Dim older As String = MakeProject(data, "Older.elk", "2023.0.1")
        Dim backupFolder As String = Path.Combine(data, "backups", "Exact")
        Directory.CreateDirectory(backupFolder)
        File.WriteAllText(Path.Combine(backupFolder, "Exact_20260101-120000.zip"), "zip")
        WriteSettings(data, "DestinationFolder=" & Path.Combine(data, "backups"))
        Using window As SettingsForm = OpenWindow()
            ' Exact is passed twice, but the asserted list holds it once, so adding an already
            ' listed path leaves no duplicate.
            CallPrivate(window, "AddProjectFiles", New List(Of String) From {exact, older, exact})
            ' Dropped files that are not projects are left out.
            Dim drop As New DataObject(DataFormats.FileDrop, New String() {MakeProject(data, "Packed.elp"), Path.Combine(data, "notes.txt")})
            ' The drop carries one .elp project and one .txt file. Only the project reaches the
            ' list, which then totals three items.
            CallPrivate(window, "ListDragDrop", window, New DragEventArgs(drop, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Dim items As List(Of ListViewItem) = Field(Of ListView)(window, "m_ProjectList").Items.Cast(Of ListViewItem)().ToList()
            ' The .elk projects are shown without their extension, while the .elp project keeps
            ' ".elp" in its name.
            Assert.Equal({"Exact", "Older", "Packed.elp"}, items.Select(Function(item) item.Text).ToArray())
            ' Sub-item 1 holds the EPLAN version read from the project. Its Tag holds the colour:
            ' the success colour for 2024.0.3 and the error colour for 2023.0.1.
            Assert.Equal("2024.0.3", items(0).SubItems(1).Text)
            Assert.Equal(ZenvinorUiTheme.SuccessColor, items(0).SubItems(1).Tag)
            Assert.Equal(ZenvinorUiTheme.ErrorColor, items(1).SubItems(1).Tag)
            ' Sub-item 4 shows the last backup. For Exact it comes from the zip written into
            ' backups\Exact and ends in "  zip". Older has no backup folder and shows "-".
            Assert.EndsWith("  zip", items(0).SubItems(4).Text)
            Assert.Equal("-", items(1).SubItems(4).Text)
            Assert.Equal("3 project(s)", Field(Of Label)(window, "m_CountLabel").Text)

            ' A project schedule names its project by another form of the same path.
            Field(Of List(Of ProjectSchedule))(window, "m_ProjectSchedules").Add(New ProjectSchedule() With {
                .ProjectFile = Path.Combine(data, ".", "Exact.elk"), .StartTime = "03:00", .StopWaitingAt = "05:00", .RepeatMinutes = 90, .RunDays = "Mon"})
            ' The schedule's path contains a "." segment, yet it is still matched to the Exact
            ' row. Its text combines start time, repeat minutes and days; rows without a schedule
            ' show "Default".
            CallPrivate(window, "RefreshProjectSchedules")
            Assert.Equal("03:00 / 90 min Mon", items(0).SubItems(5).Text)
            Assert.Equal("Default", items(1).SubItems(5).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AFolderSearchFindsProjectsAndOffersOnlyNewOnes()
        Dim data As String = NewDataFolder()
        Dim listed As String = MakeProject(data, "Listed.elk")
        Directory.CreateDirectory(Path.Combine(data, "sub"))
        Dim found As String = MakeProject(Path.Combine(data, "sub"), "Found.elp")
        ' Writing into Listed.edb only works if MakeProject created that folder. The expected
        ' search result leaves out the .elk placed inside it.
        File.WriteAllText(Path.Combine(data, "Listed.edb", "Inside.elk"), "not searched")
        File.WriteAllText(Path.Combine(data, "Template.elt"), "not a project")
        ' A linked folder leads to a folder searched already.
        Process.Start(New ProcessStartInfo("ln", "-s """ & Path.Combine(data, "sub") & """ """ & Path.Combine(data, "link") & """") With {.UseShellExecute = False}).WaitForExit()
        ' The result holds Listed and Found, once each, in that order. The .elt template is not
        ' counted, and the symlink to "sub" does not yield Found a second time.
        Dim result As ProjectSearch.Result = ProjectSearch.Find({data}, CancellationToken.None, New ProjectSearch.Progress())
        Assert.Equal({listed, found}, result.Found.ToArray())
        Using dialog As New ProjectSearchDialog(New List(Of String) From {data}, {listed}, 5)
            ' Reading Handle makes WinForms create the dialog's window, so ShowResults runs
            ' against a created window.
            Assert.NotEqual(IntPtr.Zero, dialog.Handle)
            dialog.ShowResults(result)
            ' Of the two found projects, one is already in the list passed to the dialog, so the
            ' dialog counts one as already listed.
            Assert.Equal(1, dialog.AlreadyListed)
            ' The primary button closes with OK and offers only the project that is not yet
            ' listed.
            CallPrivate(dialog, "PrimaryClick", dialog, EventArgs.Empty)
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Assert.Equal({found}, dialog.SelectedProjects.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TheComputerSearchOffersTheDrivesAndStopsWhenAsked()
        NewDataFolder()
        ' Passing Nothing instead of folders opens the dialog for a computer search, which must
        ' list at least one drive to choose from.
        Using dialog As New ProjectSearchDialog(Nothing, New String() {}, 5)
            Assert.NotEmpty(Field(Of CheckedListBox)(dialog, "m_DriveList").Items)
        End Using
        Using stopped As New CancellationTokenSource()
            ' The token is cancelled before Find starts. The result is therefore marked Cancelled,
            ' and no folder has been checked.
            stopped.Cancel()
            Dim result As ProjectSearch.Result = ProjectSearch.Find(ProjectSearch.GetDrives().Select(Function(drive) drive.Root), stopped.Token, Nothing)
            Assert.True(result.Cancelled)
            Assert.Equal(0, result.FoldersChecked)
        End Using
    End Sub

    <Fact>
    Public Sub RemovedProjectsLeaveTheSavedListAtTheNextSave()
        Dim data As String = NewDataFolder()
        Dim keep As String = MakeProject(data, "Keep.elk")
        WriteSettings(data, "Project=" & keep, "Project=" & MakeProject(data, "Drop.elk"), "DestinationFolder=" & data, "RunMode=Window")
        Using window As SettingsForm = OpenWindow()
            ' With no row selected, nothing is removed, and the status bar asks for a selection.
            CallPrivate(window, "RemoveSelectedProjects")
            Assert.EndsWith("Select the projects to remove first.", StatusText(window))
            Dim list As ListView = Field(Of ListView)(window, "m_ProjectList")
            Dim drop As ListViewItem = list.Items.Cast(Of ListViewItem)().Single(Function(item) item.Text = "Drop")
            drop.Selected = True
            ' CloseDialogsWhile closes the question box that the removal raises, and returns its
            ' text, which must not be empty.
            Assert.NotEmpty(CloseDialogsWhile(Sub() CallPrivate(window, "RemoveSelectedProjects")))
            ' Closing the question is no "Yes": nothing is removed.
            Assert.Equal(2, list.Items.Count)
            ' Removing the row directly skips the question. The change still counts as unsaved,
            ' and saving writes a list with only Keep in it.
            list.Items.Remove(drop)
            Assert.True(CBool(CallPrivate(window, "HasUnsavedChanges")))
            Assert.True(CBool(CallPrivate(window, "SaveSettings", False)))
            Assert.Equal({keep}, BackupSettings.Load().Projects.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SavingChecksTheSettingsAndTheLicenseForServiceAndTask()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Plant.elk")
        Using window As SettingsForm = OpenWindow()
            ' ValidateSettings returns String.Empty for valid settings, and otherwise the message
            ' that saving would show.
            Dim check As Func(Of BackupSettings, String) = Function(settings) CStr(CallPrivate(window, "ValidateSettings", settings))
            Dim valid As Func(Of BackupSettings) = Function() New BackupSettings() With {.Projects = New List(Of String) From {project}, .DestinationFolder = data}
            Assert.Equal("Add at least one EPLAN project.", check(New BackupSettings()))
            Assert.Equal(String.Empty, check(valid()))
            Dim twins As BackupSettings = valid()
            ' Two projects share the file name Plant.elk in different folders. With SameFileName
            ' on, both would write the same backup name, so validation refuses.
            twins.Projects.Add(Path.Combine(data, "other", "Plant.elk"))
            twins.SameFileName = True
            Assert.StartsWith("Fixed filenames would overwrite", check(twins))
            Dim fixedExe As BackupSettings = valid()
            fixedExe.EplanSelection = EplanSelectionKind.Fixed
            ' The fixed EPLAN.exe path points to a file that was never created.
            fixedExe.EplanExecutable = Path.Combine(data, "EPLAN.exe")
            Assert.StartsWith("Choose the fixed EPLAN.exe", check(fixedExe))
            Dim mail As BackupSettings = valid()
            mail.MailEnabled = True
            ' Turning mail on without the SMTP fields filled in fails validation.
            Assert.StartsWith("Fill in SMTP server", check(mail))
            Dim noDay As BackupSettings = valid()
            ' "None" as RunDays leaves no day selected.
            noDay.RunDays = "None"
            Assert.Equal("Select at least one day under 'Run on'.", check(noDay))

            Field(Of TextBox)(window, "m_DestinationBox").Text = data
            CallPrivate(window, "AddProjectFiles", New List(Of String) From {project})
            Field(Of ComboBox)(window, "m_RunModeCombo").SelectedIndex = CInt(RunModeKind.Service)
            ' Free mode may not save the service mode.
            EnterFreeMode(data)
            ' In free mode, saving with the service mode shows exactly one dialog and returns
            ' False. The settings file is still absent afterwards.
            Dim dialogs As List(Of String) = CloseDialogsWhile(Sub() Assert.False(CBool(CallPrivate(window, "SaveSettings", False))))
            Assert.Single(dialogs)
            Assert.False(File.Exists(BackupSettings.GetSettingsFile()))
            ' Switching to the window mode lets the same save succeed, and the loaded file holds
            ' that mode and the single project.
            Field(Of ComboBox)(window, "m_RunModeCombo").SelectedIndex = CInt(RunModeKind.Window)
            Assert.True(CBool(CallPrivate(window, "SaveSettings", False)))
            Dim saved As BackupSettings = BackupSettings.Load()
            Assert.Equal(RunModeKind.Window, saved.RunMode)
            Assert.Equal({project}, saved.Projects.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub InThisWindowModeTheOpenWindowStartsADueRun()
        Dim data As String = NewDataFolder()
        ' StartTime is one minute ago and StopWaitingAt two hours ahead, so a run is due at once.
        ' ConfirmSeconds=0 lets it start without waiting for confirmation.
        WriteSettings(data, "Project=" & MakeProject(data, "Window.elk"), "DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly",
                      "ConfirmSeconds=0", "RunMode=Window", "StartTime=" & Date.Now.AddMinutes(-1).ToString("HH:mm"), "StopWaitingAt=" & Date.Now.AddHours(2).ToString("HH:mm"))
        Using window As SettingsForm = OpenWindow()
            ' A due slot makes the check start a worker thread and set m_WindowRunActive while it
            ' runs.
            CallPrivate(window, "CheckWindowSchedule")
            Assert.True(Field(Of Boolean)(window, "m_WindowRunActive"))
            Assert.True(Field(Of Thread)(window, "m_WindowRunWorker").Join(60000))
            ' DoEvents processes the form's queued messages. Only after this is m_WindowRunActive
            ' expected to be False and the status text to be updated.
            Application.DoEvents()
            Assert.False(Field(Of Boolean)(window, "m_WindowRunActive"))
            Assert.Contains("Scheduled backup finished: all projects backed up.", StatusText(window))
            Assert.Single(Directory.GetFiles(Path.Combine(data, "backups", "Window"), "Window_*.zip"))
            Assert.Contains("Run of this window for ", ServiceLog())
            ' The slot has run: the next check starts nothing.
            CallPrivate(window, "CheckWindowSchedule")
            Assert.False(Field(Of Boolean)(window, "m_WindowRunActive"))
        End Using
    End Sub

    <Fact>
    Public Sub TheActivityLogFollowsTheRunAndTheProgressShowsItsState()
        ' Classify takes a log line and the kind of the line before it. Marker words in the line
        ' choose the kind: ERROR, OK, NOT LICENSED, or a "Settings file:" detail.
        Assert.Equal(ActivityKind.Error, ActivityLog.Classify("[2026-12-15 06:00:00] P: ERROR during ZIP copy", ActivityKind.Normal))
        Assert.Equal(ActivityKind.Zip, ActivityLog.Classify("[2026-12-15 06:00:00] OK       P.elk -> P_1.zip", ActivityKind.Normal))
        Assert.Equal(ActivityKind.Warning, ActivityLog.Classify("[service] [2026-12-15 06:00:00] NOT LICENSED: Free mode", ActivityKind.Normal))
        Assert.Equal(ActivityKind.Detail, ActivityLog.Classify("[2026-12-15 06:00:00] Settings file:      x", ActivityKind.Normal))
        ' A "----- New run" line is a section whatever came before it. An indented "at" stack line
        ' takes over the previous kind, here Error.
        Assert.Equal(ActivityKind.Section, ActivityLog.Classify("----- New run: x -----", ActivityKind.Error))
        Assert.Equal(ActivityKind.Error, ActivityLog.Classify("   at a stack line", ActivityKind.Error))
        Assert.Equal(ActivityLevel.Detailed, New ActivityLogLine() With {.Kind = ActivityKind.Detail}.Level)
        ' Error lines are written to the RTF with colour table entry 3.
        Assert.Contains("\cf3 ", ActivityLog.ToRtf({New ActivityLogLine() With {.Text = "boom", .Kind = ActivityKind.Error}}, "Mono", 9))

        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Shown.elk")
        Dim settings As BackupSettings = WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly", "RunMode=Window")
        Using window As SettingsForm = OpenWindow()
            ' The engine writes the log and progress that OnProgressTick then reads into the
            ' progress label, the project row and the log box.
            Dim engine As New BackupEngine(settings, Nothing)
            engine.StartLog("Manual run (settings window)")
            engine.RunAll(False, Date.Now, False)
            CallPrivate(window, "OnProgressTick")
            Assert.StartsWith("Last run ", Field(Of Label)(window, "m_ProgressText").Text)
            Assert.Contains("(manual run): all 1 backup(s) succeeded", Field(Of Label)(window, "m_ProgressText").Text)
            Assert.StartsWith("OK  ", Field(Of ListView)(window, "m_ProjectList").Items(0).SubItems(3).Text)
            Dim logBox As RichTextBox = Field(Of RichTextBox)(window, "m_LogBox")
            Assert.Contains("RESULT: all 1 backup(s) succeeded", logBox.Text)
            ' "Errors only" hides the normal lines; the log file keeps them.
            Field(Of ComboBox)(window, "m_LogLevelCombo").SelectedIndex = CInt(ActivityLevel.Errors)
            Assert.DoesNotContain("RESULT:", logBox.Text)

            ' A run whose process is gone is shown as interrupted.
            Dim gone As Process = Process.Start(New ProcessStartInfo("true") With {.UseShellExecute = False})
            gone.WaitForExit()
            Dim progress As New RunProgress() With {.Running = True, .Mode = "Command line run (/runnow)", .ProcessId = gone.Id, .Total = 4, .Done = 1, .SubDone = 1, .SubTotal = 2}
            progress.Save(0)
            ' 0.375 is (Done + SubDone / SubTotal) / Total = (1 + 1/2) / 4: one finished project
            ' plus half of the next, out of four.
            Assert.Equal(0.375, RunProgress.Load().GetFraction())
            Assert.True(RunProgress.Load().IsInterrupted())
            CallPrivate(window, "RefreshProgress")
            Assert.Contains("Command line run was interrupted (1 of 4 project(s) done", Field(Of Label)(window, "m_ProgressText").Text)
            ' Once the Id is the test's own running process, the same progress no longer counts as
            ' interrupted.
            progress.ProcessId = Process.GetCurrentProcess().Id
            progress.Save(0)
            Assert.False(RunProgress.Load().IsInterrupted())
        End Using
    End Sub

    <Fact>
    Public Sub HelpAndTheUpdateCheckAnswer()
        NewDataFolder()
        Using window As SettingsForm = OpenWindow()
            ' F1 opens the help box, and exactly one box is expected. Its text states that update
            ' checks are manual.
            Dim help As List(Of String) = CloseDialogsWhile(Sub() CallPrivate(window, "FormKeyDown", window, New KeyEventArgs(Keys.F1)))
            Assert.Contains("Check for updates is manual.", help.Single())
            Assert.Single(CloseDialogsWhile(Sub() CallPrivate(window, "CheckForUpdates")))
        End Using
    End Sub

    <Fact>
    Public Sub TheServiceMenuCreatesAndRemovesTheScheduledTask()
        Dim data As String = NewDataFolder()
        WriteSettings(data, "Project=" & MakeProject(data, "Menu.elk"), "DestinationFolder=" & data, "RunMode=Task")
        Using window As SettingsForm = OpenWindow()
            Dim menu As ContextMenuStrip = Field(Of ContextMenuStrip)(window, "m_ServiceMenu")
            Assert.Contains("Create / update scheduled task", menu.Items.Cast(Of ToolStripItem)().Select(Function(item) item.Text))
            ' The same command strings used on the command line drive the task from the menu, and
            ' the service label follows each change.
            CallPrivate(window, "ServiceCommand", "/createtask", String.Empty)
            Assert.True(ScheduledTask.Exists())
            ' Only the prefix up to "next run " is compared, since the run time after it changes
            ' with the clock.
            Assert.Equal("Scheduled task: active as " & RunAccount.GetCurrentUserName() & " (while signed in)  -  next run ", Field(Of Label)(window, "m_ServiceLabel").Text.Substring(0, ("Scheduled task: active as " & RunAccount.GetCurrentUserName() & " (while signed in)  -  next run ").Length))
            CallPrivate(window, "ServiceCommand", "/deletetask", String.Empty)
            Assert.False(ScheduledTask.Exists())
            Assert.Equal("Scheduled task: not created yet", Field(Of Label)(window, "m_ServiceLabel").Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheFolderButtonsOpenExistingFoldersOnly()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Open.elk")
        WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"), "RunMode=Window")
        Using window As SettingsForm = OpenWindow()
            Field(Of ListView)(window, "m_ProjectList").Items(0).Selected = True
            ' No backup has run yet, so backups\Open does not exist. The status names that missing
            ' folder instead of opening it.
            CallPrivate(window, "OpenSelectedBackupFolder")
            Assert.EndsWith("Folder does not exist yet: " & Path.Combine(data, "backups", "Open"), StatusText(window))
            ' Setting "ready" first shows that opening the existing project folder leaves the
            ' status text unchanged.
            CallPrivate(window, "SetStatus", "ready")
            CallPrivate(window, "OpenSelectedProjectFolder")
            Assert.EndsWith("ready", StatusText(window))
        End Using
    End Sub
End Class
