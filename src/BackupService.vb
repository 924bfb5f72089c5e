Imports System.IO
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' Windows service that performs the scheduled backups at night.
''' The service only performs backups in "Service" mode; in Free mode it remains idle.
''' </summary>
Public Class BackupService
    Inherits ServiceBase

    ' The log can grow rapidly; once it exceeds 1 MiB it is moved to Service.previous.log.
    Private Const MaxServiceLogBytes As Long = 1024 * 1024

    ' Stop signal, also passed to the backup engine during a run.
    Private ReadOnly m_Stop As New ManualResetEvent(False)
    Private m_Worker As Thread

    Public Sub New()
        ServiceName = BackupSettings.ServiceName
        CanStop = True
        CanShutdown = True
        AutoLog = True
    End Sub

    ' --- Start, stop and shutdown ---------------------------------------------------

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Reset is needed because a previous OnStop left the event set, and the new loop would
        ' otherwise exit at once.
        m_Stop.Reset()
        m_Worker = New Thread(AddressOf SchedulerLoop)
        m_Worker.IsBackground = True
        m_Worker.Name = "AutoBackupAtNight scheduler"
        m_Worker.Start()
    End Sub

    Protected Overrides Sub OnStop()
        StopWorker()
    End Sub

    ' At Windows shutdown we signal stop within the allotted time.
    Protected Overrides Sub OnShutdown()
        StopWorker()
    End Sub

    Private Sub StopWorker()
        m_Stop.Set()

        If Me.m_Worker IsNot Nothing AndAlso Me.m_Worker.IsAlive Then
            ' Extra time is requested before the 55-second join, so the join gives up before
            ' the 60 seconds run out. The thread is a background thread, so a worker still
            ' busy after the join does not keep the process alive.
            Try
                Me.RequestAdditionalTime(60000)
            Catch ex As NotImplementedException
                ' Mono's service host (mono-service) cannot grant more time; the join still runs.
            End Try
            Me.m_Worker.Join(55000)
        End If

        ' This is written even when the join timed out.
        WriteServiceLog("Service stopped.")
    End Sub

    ' --- The main loop --------------------------------------------------------------

    Private Sub SchedulerLoop()
        WriteServiceLog("Service started (" & GetType(BackupService).Assembly.Location & ", account " & Environment.UserDomainName & "\" & Environment.UserName & ").")

        ' Throttle the repeated messages; they are written again only when the situation changes.
        Dim lastSkipLog As Date = Date.MinValue
        Dim lastWaitLog As Date = Date.Now

        Do
            Try
                ' Settings are reloaded every cycle, so changes made in the GUI apply within
                ' about a minute without a restart.
                Dim settings As BackupSettings = BackupSettings.Load()

                ' In Free mode the night service does not start backups; it remains ready in case the mode is switched via the GUI.
                If settings.RunMode <> RunModeKind.Service Then
                    ' lastSkipLog also holds sentinel dates: MinValue+1 day for free mode,
                    ' MinValue+2 days for no license, and MaxValue for no plan. These cannot
                    ' equal a real plan time, so each change of situation logs exactly once.
                    If lastSkipLog <> Date.MinValue.AddDays(1) Then
                        WriteServiceLog("Run mode is '" & BackupSettings.DescribeRunMode(settings.RunMode) & "': this service does not start backups. Remove the service in the settings window (Service / task... > Remove service).")
                        lastSkipLog = Date.MinValue.AddDays(1)
                    End If
                    If m_Stop.WaitOne(TimeSpan.FromMinutes(1)) Then Exit Do
                    Continue Do
                End If

                ' License check at every cycle: an expired/absent license causes the service to stop starting jobs.
                Dim license As LicenseInfo = LicenseService.GetLicense(True)
                If Not license.AllowsUnattended Then
                    If lastSkipLog <> Date.MinValue.AddDays(2) Then
                        WriteServiceLog("NOT LICENSED: Windows service and Task Scheduler require a valid CalnoVik license or an active trial. Every Auto Backup license includes both modes. In Free mode, choose 'This window' or run a manual backup. " & license.Describe() & If(license.Problem.Length > 0, " - " & license.Problem, ""))
                    End If
                    lastSkipLog = Date.MinValue.AddDays(2)
                    If m_Stop.WaitOne(TimeSpan.FromMinutes(1)) Then Exit Do
                    Continue Do
                End If

                Dim plan As RunPlan = ProjectScheduler.GetNext(settings, Date.Now)
                If plan Is Nothing Then
                    If lastSkipLog <> Date.MaxValue Then
                        WriteServiceLog("No run planned: check 'First run' and 'Run on' in the settings.")
                        lastSkipLog = Date.MaxValue
                    End If
                    If m_Stop.WaitOne(TimeSpan.FromMinutes(1)) Then Exit Do
                    Continue Do
                End If

                If plan.RunAt <= Date.Now Then
                    RunNight(settings, plan)
                    ' The pause after a run is also interruptible by stop.
                    If m_Stop.WaitOne(TimeSpan.FromMinutes(1)) Then Exit Do
                Else
                    ' A different RunAt means the plan changed, so it is logged again.
                    If plan.RunAt <> lastSkipLog Then
                        WriteServiceLog("Next run: " & plan.Describe() & ", " & settings.Projects.Count.ToString() & " project(s), days: " & CStr(If(settings.RunDays.Length = 0, "every day", settings.RunDays)) & ".")
                        lastSkipLog = plan.RunAt
                        lastWaitLog = Date.Now
                    ElseIf (Date.Now - lastWaitLog).TotalMinutes >= 60 Then
                        WriteServiceLog("Service running; next run " & plan.Describe() & ".")
                        lastWaitLog = Date.Now
                    End If
                    ' The wait is clamped to 1–60 seconds. For example, a run 40 s away waits
                    ' 40 s, one 3 hours away waits 60 s, and an overdue one waits 1 s.
                    Dim seconds = Math.Min(60.0, Math.Max(1.0, (plan.RunAt - Date.Now).TotalSeconds))
                    If m_Stop.WaitOne(TimeSpan.FromSeconds(seconds)) Then Exit Do
                End If

            Catch ex As Exception
                ' Any exception is logged and retried a minute later, so one bad cycle does
                ' not end the scheduler.
                WriteServiceLog("ERROR in the scheduler: " & ex.ToString())
                If m_Stop.WaitOne(TimeSpan.FromMinutes(1)) Then Exit Do
            End Try
        Loop
    End Sub

    Private Sub RunNight(ByVal settings As BackupSettings, ByVal plan As RunPlan)
        WriteServiceLog("Night run " & plan.RunDay.ToString("yyyy-MM-dd") & " started.")

        ' The stop event is shared so a stop request can interrupt a run in progress.
        Dim engine As New BackupEngine(settings, m_Stop)
        engine.StartLog("Service run for the night of " & plan.RunDay.ToString("yyyy-MM-dd"))
        Dim ok As Boolean = engine.RunAll(False, plan.Deadline, True, True)

        Dim summary = "Scheduled check " & plan.RunDay.ToString("yyyy-MM-dd") & " finished: " & engine.DescribeResult(ok) & ". Log: " & engine.LogFile
        WriteServiceLog(summary)
        Try
            EventLog.WriteEntry(summary, If(ok, EventLogEntryType.Information, EventLogEntryType.Warning))
        Catch
            ' The Application Event Log is not always available to the service.
        End Try
    End Sub

    Public Shared Function WriteServiceLog(ByVal message As String) As String
        Dim logPath As String = IO.Path.Combine(BackupSettings.GetLogFolder(), "Service.log")
        Try
            Directory.CreateDirectory(BackupSettings.GetLogFolder())
            ' Rotation: once the log exceeds 1 MiB it is moved to Service.previous.log.
            If IO.File.Exists(logPath) AndAlso New IO.FileInfo(logPath).Length > MaxServiceLogBytes Then
                Dim previousPath As String = IO.Path.Combine(BackupSettings.GetLogFolder(), "Service.previous.log")
                ' File.Move throws when the target exists, so the old copy is deleted first.
                If IO.File.Exists(previousPath) Then IO.File.Delete(previousPath)
                IO.File.Move(logPath, previousPath)
            End If
            IO.File.AppendAllText(logPath,
                "[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " & message & Environment.NewLine)
        Catch
            ' Logging must not break operations.
        End Try
        Return logPath
    End Function
End Class
