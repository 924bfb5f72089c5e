' Manages one Windows scheduled task, named by TaskName, through schtasks.exe and, for the
' specific-user mode, through late-bound calls to the Task Scheduler COM service. BuildTaskXml
' produces the task definition for both creation paths. Create writes that XML to a temporary file
' for schtasks, while CreateWithPassword passes it as a string to RegisterTask together with a
' password taken from RunAccount. Exists, Delete, RunNow and QueryRunAs all go through the
' RunSchtasks overloads, which return the process exit code and add error text only when asked to.
' Create and RunNow call LicenseService.RequireUnattended before doing anything else.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security.Principal

''' <summary>
''' Creates, queries and removes the Windows scheduled task that starts the backup
''' automatically at night. Everything goes through schtasks.exe / the Task Scheduler
''' COM object - no CLI or dialog interaction, as required for unattended operation.
''' </summary>
Public NotInheritable Class ScheduledTask
    ''' <summary>
    ''' The last backslash separates the task folder from the task name, and CreateWithPassword
    ''' splits on it, so the name part must contain no backslash.
    ''' </summary>
    Public Const TaskName As String = "ZenviNor\AutoBackupAtNight"

    ''' <summary>
    ''' A private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Exists() As Boolean
        Dim ignored As New StringBuilder()
        ' Exit code 0 from /Query means the task is registered and any other code counts as
        ' absent; errors are not reported because a missing task is an expected answer here.
        Return RunSchtasks("/Query /TN """ & TaskName & """", ignored, False) = 0
    End Function

    ''' <summary>
    ''' Activating the task is a licensed function, so the licence is checked before
    ''' the task is created.
    ''' </summary>
    Public Shared Function Create(settings As BackupSettings, output As StringBuilder) As Integer
        LicenseService.RequireUnattended()

        ' A specific user account takes the COM route (password logon, runs when
        ' nobody is signed in); the passwordless modes are done via schtasks.exe alone.
        If settings.TaskAccount = TaskAccountKind.SpecificUser Then
            Return CreateWithPassword(settings, output)
        End If

        ' The GUID keeps concurrent calls from sharing one temp file, and the Finally below
        ' deletes the file whether schtasks succeeds, fails or throws.
        Dim xmlPath = Path.Combine(Path.GetTempPath(), "AutoBackupAtNight_task_" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            ' The file is written in UTF-16 to match the encoding that the BuildTaskXml header
            ' declares.
            File.WriteAllText(xmlPath, BuildTaskXml(settings), System.Text.Encoding.Unicode)
            ' /F overwrites an existing task of the same name, so calling Create again updates the
            ' task instead of failing.
            Dim exitCode = RunSchtasks("/Create /F /TN """ & TaskName & """ /XML """ & xmlPath & """", output, True)
            If exitCode = 0 Then
                Dim who = If(settings.TaskAccount = TaskAccountKind.LocalSystem,
                             "runs as Local System (also when nobody is signed in)",
                             "runs as " & RunAccount.GetEffectiveAccount(settings) & " while signed in")
                output.AppendLine($"Scheduled task '{TaskName}' created: {DescribeSchedule(settings)}, {who}.")
            End If
            Return exitCode
        Finally
            Try
                ' A failed delete is swallowed so that a locked temp file cannot replace the
                ' schtasks exit code with an exception.
                File.Delete(xmlPath)
            Catch
            End Try
        End Try
    End Function

    Private Shared Function CreateWithPassword(settings As BackupSettings, output As StringBuilder) As Integer
        Dim account = RunAccount.GetEffectiveAccount(settings)
        Dim detail As String = String.Empty
        Dim password = RunAccount.TakePendingPassword(detail)
        ' An empty password aborts with exit code 1 and the reason returned in detail.
        If password.Length = 0 Then
            output.AppendLine("The task for " & account & " was not created: " & detail & ".")
            Return 1
        End If

        Try
            ' Password-logon tasks use the batch logon right; failing to grant it is only reported
            ' as a warning, and registration still goes ahead.
            RunAccount.GrantRight(account, "SeBatchLogonRight")
        Catch ex As Exception
            output.AppendLine("WARNING: 'Log on as a batch job' could not be granted to " & account & ": " & ex.Message)
        End Try

        ' The COM call hands the password to the Task Scheduler service.
        Try
            Dim method = BindingFlags.InvokeMethod
            ' Late binding through InvokeMember needs no compile-time reference to the Task
            ' Scheduler library, and Connect with no arguments targets the local machine as the
            ' current user.
            Dim service = Activator.CreateInstance(Type.GetTypeFromProgID("Schedule.Service"))
            service.GetType().InvokeMember("Connect", method, Nothing, service, New Object() {})
            Dim root = service.GetType().InvokeMember("GetFolder", method, Nothing, service, {"\"})
            ' Example: "ZenviNor\AutoBackupAtNight" gives folder "ZenviNor" and task
            ' "AutoBackupAtNight".
            Dim folderName = TaskName.Substring(0, TaskName.LastIndexOf("\"c))
            Dim folder As Object
            Try
                ' GetFolder throws when the folder is missing, and the Catch then creates it under
                ' the root; Missing.Value leaves the security descriptor argument at its default.
                folder = service.GetType().InvokeMember("GetFolder", method, Nothing, service, {"\" & folderName})
            Catch
                folder = root.GetType().InvokeMember("CreateFolder", method, Nothing, root, {folderName, Missing.Value})
            End Try
            ' 6 = create or update, 1 = password logon
            folder.GetType().InvokeMember("RegisterTask", method, Nothing, folder,
                {TaskName.Substring(TaskName.LastIndexOf("\"c) + 1), BuildTaskXml(settings), 6, account, password, 1, Missing.Value})
            ' Success is reported only when every call above returned without an exception; a
            ' failure in Connect, CreateFolder or RegisterTask goes to the Catch and returns 1.
            output.AppendLine($"Scheduled task '{TaskName}' created: {DescribeSchedule(settings)}, runs as {account} (also when nobody is signed in).")
            Return 0
        Catch ex As Exception
            ' Exceptions raised through InvokeMember arrive wrapped in an outer exception, so the
            ' inner one carries the scheduler's message; without an inner one, the exception
            ' itself is used.
            Dim inner = If(ex.InnerException, ex)
            output.AppendLine("The task for " & account & " could not be registered: " & inner.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Resolves the run-as account from the task definition itself, so the
    ''' effective run-as account can always be compared against the current login.</summary>
    Public Shared Function QueryRunAs() As String
        Dim output As New StringBuilder()
        Dim result As String = String.Empty
        ' The /XML form prints the task definition to standard output, which comes back in result
        ' through the ByRef overload; a non-zero exit returns Nothing, distinct from the
        ' String.Empty returned when parsing fails.
        If RunSchtasks("/Query /TN """ & TaskName & """ /XML", output, False, result) <> 0 Then
            Return Nothing
        End If
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(result.Trim())
            Dim mgr As New XmlNamespaceManager(doc.NameTable)
            ' Task XML puts every element in this namespace, so XPath queries need the t prefix or
            ' SelectSingleNode finds nothing.
            mgr.AddNamespace("t", "http://schemas.microsoft.com/windows/2004/02/mit/task")

            Dim userNode = doc.SelectSingleNode("//t:Principal/t:UserId", mgr)
            Dim logonNode = doc.SelectSingleNode("//t:Principal/t:LogonType", mgr)

            Dim account = If(userNode Is Nothing, String.Empty, userNode.InnerText)
            ' A SID such as S-1-5-18 is translated to an account name; if translation fails, the
            ' raw SID string is kept.
            If account.StartsWith("S-1-", StringComparison.OrdinalIgnoreCase) Then
                Try
                    account = New SecurityIdentifier(account).Translate(GetType(NTAccount)).Value
                Catch
                End Try
            End If
            ' Any account ending in \SYSTEM is shown as Local System, matching the wording that
            ' Create prints for that mode.
            If account.EndsWith("\SYSTEM", StringComparison.OrdinalIgnoreCase) Then
                account = "Local System"
            End If
            ' InteractiveToken is the logon type that BuildTaskXml writes for the default mode,
            ' where the task runs only while the user is signed in.
            If logonNode IsNot Nothing AndAlso logonNode.InnerText = "InteractiveToken" Then
                account &= " (while signed in)"
            End If
            Return account
        Catch
            Return String.Empty
        End Try
    End Function

    Public Shared Function Delete(output As StringBuilder) As Integer
        ' A missing task counts as success with exit code 0, so Delete can be called repeatedly.
        If Not Exists() Then
            output.AppendLine("The scheduled task does not exist.")
            Return 0
        End If
        Dim exitCode = RunSchtasks("/Delete /F /TN """ & TaskName & """", output, True)
        If exitCode = 0 Then
            output.AppendLine("Scheduled task removed. Settings, logs and backups are kept.")
        End If
        Return exitCode
    End Function

    ''' <summary>Triggers an immediate run via schtasks.exe.</summary>
    Public Shared Function RunNow(output As StringBuilder) As Integer
        LicenseService.RequireUnattended()
        ' /Run starts the task on demand, which the task XML permits through AllowStartOnDemand.
        Dim exitCode = RunSchtasks("/Run /TN """ & TaskName & """", output, True)
        If exitCode = 0 Then
            output.AppendLine("Scheduled task started; its progress is shown in the window.")
        End If
        Return exitCode
    End Function

    Public Shared Function DescribeSchedule(settings As BackupSettings) As String
        Dim days = settings.GetRunDays()
        ' The sort key (v + 6) Mod 7 moves value 0 to the end, so 1 maps to 0, 2 maps to 1 and 0
        ' maps to 6; each name is cut to its first three characters.
        Dim daysText = If(days.Count = 7, "every day",
                          String.Join(", ", days.OrderBy(Function(d) (CInt(d) + 6) Mod 7).Select(Function(d) d.ToString().Substring(0, 3))))
        Dim repeatText = If(settings.RepeatMinutes > 0, ", every " & settings.RepeatMinutes.ToString() & " min within the window", String.Empty)
        Return "Checks saved project schedules every minute. Default: " & daysText & " at " & settings.StartTime & repeatText & "; " & settings.ProjectSchedules.Count.ToString() & " project override(s)."
    End Function

    Private Shared Function GetStartDate(settings As BackupSettings) As Date
        Dim d = settings.GetFirstRunDay()
        ' A first run day in the past is raised to today, so the computed first start is never
        ' earlier than the current date.
        Return If(d <= Date.Today, Date.Today, d)
    End Function

    Public Shared Function BuildTaskXml(settings As BackupSettings) As String
        Dim start As TimeSpan
        ' An unparsable StartTime falls back to 22:00.
        If Not BackupSettings.TryParseTime(settings.StartTime, start) Then start = TimeSpan.FromHours(22)
        Dim firstStart = GetStartDate(settings).Add(start)

        ' ExecutionTimeLimit must cover the wait for projects that are still in use plus
        ' the longest foreground process to be closed, plus a buffer.
        Dim recheckAt = RunPlan.ComputeDeadline(settings.StopWaitingAt, firstStart)
        Dim waitHours = (recheckAt - firstStart).TotalHours
        ' Example: a 10-hour wait and a 90-minute timeout give Ceiling(10 + 1.5 + 2) = 14 hours;
        ' the result is held between 2 and 72 hours.
        Dim hours = CInt(Math.Max(2.0, Math.Min(72.0, Math.Ceiling(waitHours + settings.EplanTimeoutMinutes / 60.0 + 2.0))))

        ' The path of the running assembly becomes the task command, and its folder becomes the
        ' working directory.
        Dim exePath = GetType(ScheduledTask).Assembly.Location
        Dim ic = CultureInfo.InvariantCulture

        Dim daysBuilder As New StringBuilder()
        For Each d In settings.GetRunDays().OrderBy(Function(day) (CInt(day) + 6) Mod 7)
            daysBuilder.Append("<" & d.ToString() & " />")
        Next

        ' The task runs under the configured account mode.
        Dim principal As String
        ' S-1-5-18 is the Local System SID; the other modes write the effective account with
        ' Password logon for a specific user and InteractiveToken otherwise, which is what
        ' QueryRunAs reads back.
        Select Case settings.TaskAccount
            Case TaskAccountKind.LocalSystem
                principal = "<UserId>S-1-5-18</UserId><RunLevel>HighestAvailable</RunLevel>"
            Case TaskAccountKind.SpecificUser
                principal = "<UserId>" & Escape(RunAccount.GetEffectiveAccount(settings)) & "</UserId><LogonType>Password</LogonType><RunLevel>LeastPrivilege</RunLevel>"
            Case Else
                principal = "<UserId>" & Escape(RunAccount.GetEffectiveAccount(settings)) & "</UserId><LogonType>InteractiveToken</LogonType><RunLevel>LeastPrivilege</RunLevel>"
        End Select

        Dim xml As New StringBuilder()
        xml.AppendLine("<?xml version=""1.0"" encoding=""UTF-16""?>")
        xml.AppendLine("<Task version=""1.2"" xmlns=""http://schemas.microsoft.com/windows/2004/02/mit/task"">")
        xml.AppendLine("  <RegistrationInfo><Author>ZenviNor</Author><Description>" & Escape("Auto Backup: backs up the EPLAN projects once no user has them open, then closes. Created by ZenviNor; change it in the settings window of " & exePath) & "</Description></RegistrationInfo>")
        ' The minute trigger only starts the single core worker; the core itself
        ' resolves saved project schedules.
        xml.AppendLine("  <Triggers><TimeTrigger><Repetition><Interval>PT1M</Interval><StopAtDurationEnd>false</StopAtDurationEnd></Repetition><StartBoundary>" & Date.Today.ToString("yyyy-MM-dd'T'HH:mm:ss", ic) & "</StartBoundary><Enabled>true</Enabled></TimeTrigger></Triggers>")
        ' The Author id here matches Context="Author" on Actions, which ties the action to this
        ' principal.
        xml.AppendLine("  <Principals><Principal id=""Author"">" & principal & "</Principal></Principals>")
        ' With IgnoreNew, a minute tick that fires while a run is still going starts nothing, so
        ' only one worker runs at a time; StartWhenAvailable catches up on a start missed while
        ' the machine was unavailable.
        xml.AppendLine("  <Settings><MultipleInstancesPolicy>IgnoreNew</MultipleInstancesPolicy><DisallowStartIfOnBatteries>false</DisallowStartIfOnBatteries><StopIfGoingOnBatteries>false</StopIfGoingOnBatteries><AllowHardTerminate>true</AllowHardTerminate><StartWhenAvailable>true</StartWhenAvailable><RunOnlyIfNetworkAvailable>false</RunOnlyIfNetworkAvailable><IdleSettings><StopOnIdleEnd>false</StopOnIdleEnd><RestartOnIdle>false</RestartOnIdle></IdleSettings><AllowStartOnDemand>true</AllowStartOnDemand><Enabled>true</Enabled><Hidden>false</Hidden><RunOnlyIfIdle>false</RunOnlyIfIdle><WakeToRun>" & If(settings.TaskWakeToRun, "true", "false") & "</WakeToRun><ExecutionTimeLimit>PT" & hours.ToString(ic) & "H</ExecutionTimeLimit><Priority>7</Priority></Settings>")
        xml.AppendLine("  <Actions Context=""Author""><Exec><Command>" & Escape(exePath) & "</Command><Arguments>/task</Arguments><WorkingDirectory>" & Escape(Path.GetDirectoryName(exePath)) & "</WorkingDirectory></Exec></Actions>")
        xml.AppendLine("</Task>")
        Return xml.ToString()
    End Function

    Private Shared Function Escape(value As String) As String
        ' SecurityElement.Escape replaces XML special characters, and Nothing becomes an empty
        ' string instead of an error.
        Return System.Security.SecurityElement.Escape(If(value, String.Empty))
    End Function

    Private Shared Function RunSchtasks(arguments As String, output As StringBuilder, reportErrors As Boolean) As Integer
        Dim ignored As String = String.Empty
        Return RunSchtasks(arguments, output, reportErrors, ignored)
    End Function

    Private Shared Function RunSchtasks(arguments As String, output As StringBuilder, reportErrors As Boolean, ByRef standardOutput As String) As Integer
        ' The full system-folder path is used rather than a PATH lookup.
        Dim psi As New ProcessStartInfo(Path.Combine(Environment.SystemDirectory, "schtasks.exe"), arguments)
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p = Process.Start(psi)
            ' Standard output alone is handed back to the caller, while error text combines it
            ' with standard error.
            standardOutput = p.StandardOutput.ReadToEnd()
            Dim text = standardOutput & p.StandardError.ReadToEnd()
            p.WaitForExit(30000)
            ' Failures are added to output only when reportErrors is set, prefixed with the
            ' arguments used, and the exit code is returned either way.
            If p.ExitCode <> 0 Then
                If reportErrors Then
                    output.AppendLine("schtasks " & arguments & " -> exit code " & p.ExitCode.ToString() & ": " & text.Trim())
                End If
            End If
            Return p.ExitCode
        End Using
    End Function

End Class
