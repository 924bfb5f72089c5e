Imports System.Reflection
Imports System.Xml

''' <summary>Jobs 19 to 21: the service loop, the service commands and the task commands.</summary>
Public Class ServiceTests
    <Fact>
    Public Sub TheServiceLoopRunsADueNightAndStopsOnRequest()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Night.elk")
        WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly", "ConfirmSeconds=0",
                      "RunMode=Service", "StartTime=" & Date.Now.AddMinutes(-1).ToString("HH:mm"), "StopWaitingAt=" & Date.Now.AddHours(2).ToString("HH:mm"))
        ' OnStart and OnStop are not public, so the test calls them by reflection in this process
        ' instead of through the service manager.
        Dim service As New BackupService()
        Dim hook As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(BackupService).GetMethod("OnStart", hook).Invoke(service, {New String() {}})
        ' Waits up to 60 seconds for the loop's first scheduled check to be logged. OnStop comes
        ' only after it, so the due night has had its run.
        Assert.True(WaitFor(Function() ServiceLog().Contains("Scheduled check "), 60))
        GetType(BackupService).GetMethod("OnStop", hook).Invoke(service, Nothing)
        Dim log As String = ServiceLog()
        Assert.Contains("Service started", log)
        Assert.Contains("finished: all projects backed up", log)
        ' "Service stopped." must be the last log text, so the backup had finished before OnStop
        ' and nothing was logged afterwards.
        Assert.EndsWith("Service stopped." & Environment.NewLine, log)
        Assert.Single(Directory.GetFiles(Path.Combine(data, "backups", "Night"), "Night_*.zip"))
    End Sub

    <Fact>
    Public Sub ServiceCommandsInstallStartStopAndRemoveTheService()
        Dim data As String = NewDataFolder()
        ' TaskAccount=LocalSystem makes /install register the service under that account, as the
        ' next lines check.
        WriteSettings(data, "Project=" & MakeProject(data, "P.elk"), "DestinationFolder=" & data, "TaskAccount=LocalSystem")
        Assert.Equal(0, RunProgram("/install"))
        Assert.True(ServiceControl.IsInstalled())
        Assert.Equal("LocalSystem", ServiceControl.GetServiceAccount())
        Assert.Equal(0, RunProgram("/start"))
        ' GetStatus also reports running through this ByRef argument. Only the returned text is
        ' asserted.
        Dim running As Boolean
        Assert.Equal("Running", ServiceControl.GetStatus(running))
        Assert.True(WaitFor(Function() ServiceLog().Contains("Service started ("), 30))
        Assert.Equal(0, RunProgram("/stop"))
        Assert.Equal("Stopped", ServiceControl.GetStatus(running))
        Assert.True(WaitFor(Function() ServiceLog().Contains("Service stopped."), 30))
        Assert.Equal(0, RunProgram("/uninstall"))
        Assert.False(ServiceControl.IsInstalled())
        ' After removal, /start exits with 1 and writes the reason to the command result file.
        Assert.Equal(1, RunProgram("/start"))
        Assert.Contains("The service is not installed.", File.ReadAllText(BackupSettings.GetServiceCommandResultFile()))
        ' Starting the service is gated by the license.
        EnterFreeMode(data)
        ' In Free mode, /install exits with 1 and leaves no service behind.
        Assert.Equal(1, RunProgram("/install"))
        Assert.False(ServiceControl.IsInstalled())
    End Sub

    <Fact>
    Public Sub TaskCommandsCreateRunAndDeleteTheTask()
        Dim data As String = NewDataFolder()
        Dim destination As String = Path.Combine(data, "backups")
        WriteSettings(data, "Project=" & MakeProject(data, "Task.elk"), "DestinationFolder=" & destination, "BackupMethod=ZipOnly", "ConfirmSeconds=0",
                      "RunMode=Task", "StartTime=" & Date.Now.AddMinutes(-1).ToString("HH:mm"), "StopWaitingAt=" & Date.Now.AddHours(2).ToString("HH:mm"))
        Assert.Equal(0, RunProgram("/createtask"))
        Assert.True(ScheduledTask.Exists())
        ' Without a TaskAccount setting, the task runs as the current user and only while that
        ' user is signed in.
        Assert.Equal(RunAccount.GetCurrentUserName() & " (while signed in)", ScheduledTask.QueryRunAs())
        Assert.Equal(0, RunProgram("/runtask"))
        ' /runtask returns before the backup ends, since the task runs in its own process. Hence
        ' the wait on the log.
        Assert.True(WaitFor(Function() ServiceLog().Contains("Scheduled task run finished"), 60))
        Assert.Single(Directory.GetFiles(Path.Combine(destination, "Task"), "Task_*.zip"))
        Assert.Equal(0, RunProgram("/deletetask"))
        Assert.False(ScheduledTask.Exists())
        Assert.Null(ScheduledTask.QueryRunAs())
    End Sub

    <Fact>
    Public Sub TheTaskDefinitionRunsTheProgramWithItsAccountAndTimeLimit()
        ' The window from 22:00 to 06:00 is 8 hours, and EPLAN gets 60 minutes. Both feed the time
        ' limit checked below.
        Dim settings As New BackupSettings() With {.TaskAccount = TaskAccountKind.LocalSystem, .StartTime = "22:00", .StopWaitingAt = "06:00", .EplanTimeoutMinutes = 60, .RunDays = "Mon,Fri"}
        Dim document As New XmlDocument()
        Dim xml As String = ScheduledTask.BuildTaskXml(settings)
        ' The declaration names UTF-16, as the file schtasks reads; the text itself is loaded here.
        document.LoadXml(xml.Substring(xml.IndexOf("<Task", StringComparison.Ordinal)))
        Dim names As New XmlNamespaceManager(document.NameTable)
        names.AddNamespace("t", "http://schemas.microsoft.com/windows/2004/02/mit/task")
        ' S-1-5-18 is the well-known SID of LocalSystem.
        Assert.Equal("S-1-5-18", document.SelectSingleNode("//t:Principal/t:UserId", names).InnerText)
        ' 8 hours of waiting, one hour of EPLAN and two hours to spare.
        Assert.Equal("PT11H", document.SelectSingleNode("//t:ExecutionTimeLimit", names).InnerText)
        ' The task starts the program with /task, the same command the schedule tests run
        ' directly.
        Assert.Equal("/task", document.SelectSingleNode("//t:Exec/t:Arguments", names).InnerText)
        ' RunDays "Mon,Fri" is shown as "Mon, Fri" together with the start time.
        Assert.Contains("Default: Mon, Fri at 22:00;", ScheduledTask.DescribeSchedule(settings))

        ' The other account is named as Windows resolves it, and its password is checked with Windows.
        settings.TaskAccount = TaskAccountKind.SpecificUser
        ' ".\backup" names a local account. GetEffectiveAccount puts the machine name in place of
        ' the dot.
        settings.RunAsUser = ".\backup"
        Assert.Equal(Environment.MachineName & "\backup", RunAccount.GetEffectiveAccount(settings))
        Dim problem As String = Nothing
        ' Validation fails for this account and password, and problem is filled with a reason.
        Assert.False(RunAccount.ValidateCredentials(RunAccount.GetEffectiveAccount(settings), "secret", problem))
        Assert.False(String.IsNullOrEmpty(problem))
        ' For LocalSystem, the account is the literal "LocalSystem" and no user name is involved.
        Assert.Equal("LocalSystem", RunAccount.GetEffectiveAccount(New BackupSettings() With {.TaskAccount = TaskAccountKind.LocalSystem}))
    End Sub
End Class
