''' <summary>Job 7: the schedule, per-project schedules and the "Next run"; job 18: /task.</summary>
Public Class ScheduleTests
    ''' <summary>
    ''' Builds settings with only the scheduling fields set. The empty defaults for runDays and
    ''' firstRun leave those limits off.
    ''' </summary>
    Private Shared Function Daily(startTime As String, stopAt As String, Optional repeatMinutes As Integer = 0, Optional runDays As String = "", Optional firstRun As String = "") As BackupSettings
        Return New BackupSettings() With {.StartTime = startTime, .StopWaitingAt = stopAt, .RepeatMinutes = repeatMinutes, .RunDays = runDays, .FirstRunDate = firstRun}
    End Function

    <Fact>
    Public Sub NextRunIsTheDailyWindowAndAWindowUnderWayIsDueAtOnce()
        ' 2026-12-15 is a Tuesday, so Describe names "Tue" for the start and "Wed" for the
        ' deadline.
        Dim now As New Date(2026, 12, 15, 18, 0, 0) ' a Tuesday
        ' Date.MinValue as the last run means no slot has run yet.
        Dim plan As RunPlan = RunPlan.GetNext(Daily("22:00", "06:00"), Date.MinValue, now)
        Assert.Equal(New Date(2026, 12, 15, 22, 0, 0), plan.RunAt)
        ' The stop time 06:00 is earlier than the start 22:00, so the deadline falls on the next
        ' day: 15th 22:00 gives 16th 06:00.
        Assert.Equal(New Date(2026, 12, 16, 6, 0, 0), plan.Deadline)
        Assert.Equal("on Tue 2026-12-15 at 22:00 and waits for users until Wed 06:00", plan.Describe())

        ' At 01:00 the window that opened at 22:00 the day before is still open.
        Dim underWay As RunPlan = RunPlan.GetNext(Daily("22:00", "06:00"), Date.MinValue, New Date(2026, 12, 16, 1, 0, 0))
        Assert.Equal(New Date(2026, 12, 15, 22, 0, 0), underWay.RunAt)
        ' Once that slot has run, the next one is the following night.
        Assert.Equal(New Date(2026, 12, 16, 22, 0, 0), RunPlan.GetNext(Daily("22:00", "06:00"), underWay.WindowStart, New Date(2026, 12, 16, 1, 0, 0)).RunAt)
    End Sub

    <Fact>
    Public Sub RepeatSlotsWaitUntilTheNextSlotAndMissedOnesAreNotReplayed()
        ' Repeating every 90 minutes from 08:00 until 12:00 gives slots at 08:00, 09:30 and 11:00.
        Dim settings As BackupSettings = Daily("08:00", "12:00", 90)
        Dim plan As RunPlan = RunPlan.GetNext(settings, Date.MinValue, New Date(2026, 12, 15, 7, 0, 0))
        Assert.Equal(New Date(2026, 12, 15, 8, 0, 0), plan.RunAt)
        ' The deadline of a repeat slot is the start of the next slot: 08:00 plus 90 minutes is
        ' 09:30.
        Assert.Equal(New Date(2026, 12, 15, 9, 30, 0), plan.Deadline)
        ' At 11:10 the 08:00 and 09:30 slots are over; the 11:00 slot runs until the stop time.
        plan = RunPlan.GetNext(settings, Date.MinValue, New Date(2026, 12, 15, 11, 10, 0))
        Assert.Equal(New Date(2026, 12, 15, 11, 0, 0), plan.RunAt)
        Assert.Equal(New Date(2026, 12, 15, 12, 0, 0), plan.Deadline)
    End Sub

    <Fact>
    Public Sub RunDaysFirstRunAndStopTimeDecideTheWindow()
        ' Equal start and stop times wait 24 hours.
        Assert.Equal(New Date(2026, 12, 16, 22, 0, 0), RunPlan.ComputeDeadline("22:00", New Date(2026, 12, 15, 22, 0, 0)))
        Dim now As New Date(2026, 12, 15, 23, 0, 0) ' Tuesday
        ' Now is Tuesday 23:00, inside Tuesday's 22:00 to 23:30 window. With RunDays "Fri",
        ' Tuesday is skipped and the next run is Friday the 18th.
        Assert.Equal(New Date(2026, 12, 18, 22, 0, 0), RunPlan.GetNext(Daily("22:00", "23:30", 0, "Fri"), Date.MinValue, now).RunAt)
        ' With a first-run date of the 20th, the open window on the 15th and the days before the
        ' 20th are skipped.
        Assert.Equal(New Date(2026, 12, 20, 22, 0, 0), RunPlan.GetNext(Daily("22:00", "23:30", 0, "", "2026-12-20"), Date.MinValue, now).RunAt)
        ' A start time of "25:00" gives Nothing instead of throwing.
        Assert.Null(RunPlan.GetNext(Daily("25:00", "06:00"), Date.MinValue, now))
    End Sub

    <Fact>
    Public Sub AProjectScheduleOverridesTheSharedOneAndOnlyUsefulSchedulesAreKept()
        Dim data As String = NewDataFolder()
        ' Both projects sit in the same data folder. Only the first gets its own schedule.
        Dim project As String = MakeProject(data, "Own.elk")
        Dim other As String = MakeProject(data, "Shared.elk")
        Dim own As New ProjectSchedule() With {.ProjectFile = project, .StartTime = "03:00", .StopWaitingAt = "04:00"}
        Dim settings As New BackupSettings() With {.StartTime = "22:00", .StopWaitingAt = "06:00"}
        settings.Projects.AddRange({project, other})
        settings.ProjectSchedules.Add(own)
        Dim now As New Date(2026, 12, 15, 12, 0, 0)
        ' The empty state list means no project has run or is retrying yet. The plans are keyed by
        ' project file path.
        Dim plans As Dictionary(Of String, RunPlan) = ProjectScheduler.GetPlans(settings, New List(Of ProjectScheduleState)(), now)
        ' At 12:00 on the 15th, the own 03:00 time has passed, so the run is on the 16th. The
        ' other project uses the shared 22:00 the same day.
        Assert.Equal(New Date(2026, 12, 16, 3, 0, 0), plans(project).RunAt)
        Assert.Equal(New Date(2026, 12, 15, 22, 0, 0), plans(other).RunAt)
        ' GetNext returns the earliest plan over all projects: 15th 22:00 beats 16th 03:00.
        Assert.Equal(New Date(2026, 12, 15, 22, 0, 0), ProjectScheduler.GetNext(settings, now).RunAt)

        Assert.True(ProjectScheduler.IsUseful(own))
        ' A blank project file is not useful, and neither is a start time of "9".
        Assert.False(ProjectScheduler.IsUseful(New ProjectSchedule() With {.ProjectFile = " "}))
        Assert.False(ProjectScheduler.IsUseful(New ProjectSchedule() With {.ProjectFile = project, .StartTime = "9"}))
        ' What is saved loads again.
        Dim loaded As BackupSettings = BackupSettings.FromIniText(settings.ToIniText())
        Assert.Equal("03:00", loaded.ProjectSchedules.Single().StartTime)
        ' Two entries for the same project make loading throw instead of keeping one of them.
        Assert.Throws(Of InvalidDataException)(Function() BackupSettings.FromIniText("ProjectSchedule=" & own.ToSetting() & vbLf & "ProjectSchedule=" & own.ToSetting()))
    End Sub

    <Fact>
    Public Sub TaskBacksUpDueProjectsOnlyAndKeepsItsGates()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Due.elk")
        Dim destination As String = Path.Combine(data, "backups")
        ' The times come from the real clock because the separate /task process reads the current
        ' time itself. dueNow is one minute back, so its slot has opened.
        Dim dueNow As String = Date.Now.AddMinutes(-1).ToString("HH:mm")
        Dim later As String = Date.Now.AddHours(3).ToString("HH:mm")
        WriteSettings(data, "Project=" & project, "DestinationFolder=" & destination, "BackupMethod=ZipOnly", "ConfirmSeconds=0",
                      "RunMode=Task", "StartTime=" & later, "StopWaitingAt=" & Date.Now.AddHours(4).ToString("HH:mm"))
        ' Not due yet: nothing is backed up.
        Assert.Equal(0, RunProgram("/task"))
        ' When nothing is due, not even the destination folder is created.
        Assert.False(Directory.Exists(destination))

        WriteSettings(data, "Project=" & project, "DestinationFolder=" & destination, "BackupMethod=ZipOnly", "ConfirmSeconds=0",
                      "RunMode=Task", "StartTime=" & dueNow, "StopWaitingAt=" & later)
        Assert.Equal(0, RunProgram("/task"))
        ' Backups go into a subfolder named after the project file, one zip per run.
        Assert.Single(Directory.GetFiles(Path.Combine(destination, "Due"), "Due_*.zip"))
        Assert.Contains("Scheduled task run finished: all projects backed up", ServiceLog())
        ' The slot has run: a second start the same minute makes no second backup.
        Assert.Equal(0, RunProgram("/task"))
        Assert.Single(Directory.GetFiles(Path.Combine(destination, "Due")))

        WriteSettings(data, "Project=" & project, "DestinationFolder=" & destination, "RunMode=Service")
        ' In service mode, /task ends with exit code 3, apart from the license gate's code 2
        ' below.
        Assert.Equal(3, RunProgram("/task"))
        WriteSettings(data, "Project=" & project, "DestinationFolder=" & destination, "RunMode=Task", "StartTime=" & dueNow, "StopWaitingAt=" & later)
        EnterFreeMode(data)
        ' In Free mode, /task ends with 2 and logs the unattended-license message.
        Assert.Equal(2, RunProgram("/task"))
        Assert.Contains(LicenseService.UnattendedLicenseMessage, ServiceLog())
    End Sub

    <Fact>
    Public Sub AProjectStillInUseIsLeftToItsOwnRetry()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Busy.elk")
        Dim settings As BackupSettings = WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"),
            "BackupMethod=ZipOnly", "ConfirmSeconds=0", "RetryIntervalMinutes=15", "RunMode=Task",
            "StartTime=" & Date.Now.AddMinutes(-1).ToString("HH:mm"), "StopWaitingAt=" & Date.Now.AddHours(3).ToString("HH:mm"))
        ' The engine is built in this process so the test can hold the database file open while
        ' RunAll works.
        Dim engine As New BackupEngine(settings, Nothing)
        engine.StartLog("Scheduled task run")
        ' An EPLAN session holds the database open.
        Using session As New FileStream(Path.Combine(data, "Busy.edb", "project.eod"), FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            Assert.True(engine.RunAll(False, Date.Now, False, True))
        End Using
        ' The busy project is counted as waiting, not as failed.
        Assert.Equal(1, engine.WaitingProjects)
        Assert.Contains("still in use, independent retries scheduled", engine.DescribeResult(True))
        ' Exactly one state entry was saved, for the busy project, and it is not completed.
        Dim state As ProjectScheduleState = ProjectScheduler.LoadState().Single()
        Assert.False(state.Completed)
        ' The project's own retry is due at its next attempt, within the same slot.
        Dim retry As RunPlan = ProjectScheduler.GetNext(settings, Date.Now)
        Assert.Equal(state.NextAttempt, retry.RunAt)
        Assert.Equal(state.Slot, retry.WindowStart)
        ' With RetryIntervalMinutes=15, the retry lies more than 14 minutes ahead. The one-minute
        ' margin allows for the time the run took.
        Assert.True(retry.RunAt > Date.Now.AddMinutes(14))
    End Sub
End Class
