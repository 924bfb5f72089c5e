Imports System.Linq
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms

Public NotInheritable Class Program

    Private Sub New()
    End Sub

    ' How the program can be started:
    '   /service   -> As a Windows service (Service Control Manager)
    '   /runnow    -> Run a backup now in a CONSOLE window 
    '   /task      -> One-shot run for Windows Task Scheduler (no UI)
    '   /install | /uninstall | /start | /stop    -> Service Control
    '   /createtask | /deletetask | /runtask      -> Scheduled task control
    '   no parameters, but in interactive environment -> Settings UI opens
    <STAThread>
    Public Shared Function Main(args As String()) As Integer
        ' Only the first argument is read, and it is compared case-insensitively.
        Dim command As String = If(args IsNot Nothing AndAlso args.Length > 0, args(0).Trim().ToLowerInvariant(), String.Empty)

        Select Case command
            Case "/service"
                ' ServiceBase.Run blocks until the service stops.
                ServiceBase.Run(New BackupService())
                Return 0
            Case "/install", "/uninstall", "/start", "/stop", "/createtask", "/deletetask", "/runtask"
                Return ServiceControl.ExecuteCommand(command)
            Case "/runnow"
                Return RunNow()
            Case "/task"
                Return RunAsTask()
            Case Else
                ' The Service Control Manager starts the exe without a parameter, so a
                ' non-interactive start with no command runs as the service.
                If Not Environment.UserInteractive AndAlso Type.GetType("Mono.Runtime") Is Nothing Then
                    ' If installed as a .exe service the SCM runs it without parameters:
                    ' in this case /service is automatic.
                    ServiceBase.Run(New BackupService())
                    Return 0
                End If

                ' Both calls must happen before the first form is created;
                ' SetCompatibleTextRenderingDefault throws once a window exists.
                Application.EnableVisualStyles()
                Application.SetCompatibleTextRenderingDefault(False)
                Application.Run(New SettingsForm())
                Return 0
        End Select
    End Function

    ' Run from the Task Scheduler: runs the same backup as the
    ' service, just in one-shot mode.
    Private Shared Function RunAsTask() As Integer
        Try
            Dim settings = BackupSettings.Load()

            ' Unattended tasks are a paid Auto Backup feature. In the
            ' Unregistered copy this schtasks action may still exist, but it
            ' cannot start a backup.
            If settings.RunMode <> RunModeKind.Task Then
                ' The run mode is checked before the license, so a task left behind after
                ' switching modes logs why it did nothing instead of a license error.
                BackupService.WriteServiceLog("Scheduled task started, but the run mode is '" & BackupSettings.DescribeRunMode(settings.RunMode) & "': no backup made by the task (remove the task or switch the run mode).")
                ' Exit codes: 0 means nothing due or success, 1 means some backups failed, 2 means
                ' an exception (including a license refusal), 3 means the wrong run mode.
                Return 3
            End If
            ' Throws when there is neither a license nor an active trial. The Catch below logs it
            ' and returns 2.
            LicenseService.RequireUnattended()

            Dim plan = ProjectScheduler.GetNext(settings, DateTime.Now)
            ' If the task fires before the planned time, or nothing is planned, it exits 0 without
            ' a backup.
            If plan Is Nothing OrElse plan.RunAt > DateTime.Now Then Return 0

            BackupService.WriteServiceLog(String.Format("Scheduled task run started ({0} project(s), {1}).", settings.Projects.Count,
                               If(plan.Deadline > DateTime.Now, "waits for users until " & plan.Deadline.ToString("yyyy-MM-dd HH:mm"), "outside the schedule window: one check, no waiting")))
            Dim engine As New BackupEngine(settings, Nothing)

            ' Deadline: At the end of the scheduled window; does not wait for projects if we started outside the window.
            engine.StartLog("Scheduled task run" & If(plan.Deadline > DateTime.Now, ", waiting for users until " & plan.Deadline.ToString("yyyy-MM-dd HH:mm"), " (started outside the schedule window: one check, no waiting)"))
            ' When the deadline is already past, projects are checked once and locked ones are not
            ' waited for.
            Dim allSucceeded = engine.RunAll(False, plan.Deadline, True, True)

            BackupService.WriteServiceLog("Scheduled task run finished: " & engine.DescribeResult(allSucceeded) & ". Log: " & engine.LogFile)
            Return If(allSucceeded, 0, 1)
        Catch ex As Exception
            BackupService.WriteServiceLog("ERROR in the scheduled task run: " & ex.ToString())
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' There is no license gate here, because a user starts this run by hand, so it also works in
    ''' Free mode.
    ''' </summary>
    Private Shared Function RunNow() As Integer
        Try
            Dim settings = BackupSettings.Load()
            Dim engine As New BackupEngine(settings, Nothing)
            engine.StartLog("Command line run (/runnow)")
            ' Waits for locked projects until the configured stop time; the run is
            ' started by a user from the command line, not by an unattended process.
            Return If(engine.RunAll(True, RunPlan.ComputeDeadline(settings.StopWaitingAt, DateTime.Now), True, False), 0, 1)
        Catch ex As Exception
            ' Errors go to the service log and exit code 2, because this console run may have no
            ' other visible output.
            BackupService.WriteServiceLog("ERROR in /runnow: " & ex.ToString())
            Return 2
        End Try
    End Function

End Class
