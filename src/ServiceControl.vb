Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Text

''' <summary>Install, uninstall, start and stop the Windows service.</summary>
Public NotInheritable Class ServiceControl
    ''' <summary>
    ''' Only shared members exist, so instances are prevented.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Scans all installed services and compares names ignoring case. GetStatus, Install, Uninstall
    ''' and ChangeState all check this first.
    ''' </summary>
    Public Shared Function IsInstalled() As Boolean
        Return ServiceController.GetServices().Any(Function(service) String.Equals(service.ServiceName, BackupSettings.ServiceName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' running is cleared first, so it stays False when the service is not installed or the query
    ''' throws. The returned text is the ServiceControllerStatus name, such as "Running" or
    ''' "StopPending", or "Unknown (...)" carrying the exception message.
    ''' </summary>
    Public Shared Function GetStatus(ByRef running As Boolean) As String
        running = False
        Try
            If Not ServiceControl.IsInstalled() Then
                Return "Not installed"
            End If
            Using service As New ServiceController(BackupSettings.ServiceName)
                running = (service.Status = ServiceControllerStatus.Running)
                Return service.Status.ToString()
            End Using
        Catch ex As Exception
            Return "Unknown (" & ex.Message & ")"
        End Try
    End Function

    ''' <summary>
    ''' Reads the ObjectName value (the logon account) from the service's registry key. It returns
    ''' an empty string when the key is missing or any read error occurs.
    ''' </summary>
    Public Shared Function GetServiceAccount() As String
        Try
            Using key = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & BackupSettings.ServiceName)
                If key IsNot Nothing Then
                    Return Convert.ToString(key.GetValue("ObjectName", String.Empty))
                End If
            End Using
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>Executes a service command and returns an exit code. The
    ''' message is written to a file for the calling process.</summary>
    Public Shared Function ExecuteCommand(ByVal command As String) As Integer
        ' output gathers the messages of every step. The caller receives them through the result
        ' file written below, plus the service log. An unrecognised command matches no Case and
        ' returns 0 with empty output.
        Dim output As New StringBuilder()
        Dim exitCode As Integer = 0
        Try
            If command = "/install" OrElse command = "/start" OrElse command = "/createtask" OrElse command = "/runtask" Then
                ' The commands that install, start or run the backup must pass the license check
                ' before any work. An exception there skips the Select and yields exit code 1.
                LicenseService.RequireUnattended()
            End If
            Select Case command
                Case "/install" : exitCode = Install(output)
                Case "/uninstall" : exitCode = Uninstall(output)
                Case "/start" : exitCode = ChangeState(True, output)
                Case "/stop" : exitCode = ChangeState(False, output)
                Case "/createtask"
                    PrepareDataFolder(output)
                    ' Any nonzero result from the scheduled-task calls collapses to 1, so callers
                    ' see only 0 or 1.
                    exitCode = If(ScheduledTask.Create(BackupSettings.Load(), output) <> 0, 1, 0)
                Case "/deletetask"
                    exitCode = If(ScheduledTask.Delete(output) <> 0, 1, 0)
                Case "/runtask"
                    exitCode = If(ScheduledTask.RunNow(output) <> 0, 1, 0)
            End Select
        Catch ex As Exception
            output.AppendLine("ERROR: " & ex.Message)
            exitCode = 1
        End Try
        ' Logged on both success and failure, after the Catch has added any ERROR line.
        BackupService.WriteServiceLog("Service command " & command & " (exit code " & exitCode.ToString() & "): " & output.ToString().Trim())
        Try
            ' The data folder is created first because the result file lives there. A write
            ' failure is swallowed, so RunElevated then finds no file and returns an empty result
            ' text.
            Directory.CreateDirectory(BackupSettings.GetDataFolder())
            File.WriteAllText(BackupSettings.GetServiceCommandResultFile(), output.ToString())
        Catch
        End Try
        Return exitCode
    End Function

    Private Shared Function Install(ByVal output As StringBuilder) As Integer
        Dim programFile As String = GetType(ServiceControl).Assembly.Location
        ' The VB literal "\""" is a backslash followed by a quote. For C:\App\x.exe the text
        ' becomes \"C:\App\x.exe\" /service, which sits inside binPath= "..." so the path stays
        ' quoted for sc.exe.
        Dim commandLine As String = String.Concat("\""", programFile, "\"" /service")

        PrepareDataFolder(output)
        ' An existing service is reconfigured with the current program path instead of created.
        ' Both branches set delayed automatic start.
        If ServiceControl.IsInstalled() Then
            If RunSc(String.Format("config {0} binPath= ""{1}"" start= delayed-auto DisplayName= ""{2}""", BackupSettings.ServiceName, commandLine, BackupSettings.ServiceDisplayName), output) <> 0 Then
                Return 1
            End If
            output.AppendLine("Service already installed; program path updated to " & programFile)
        Else
            If RunSc(String.Format("create {0} binPath= ""{1}"" start= delayed-auto DisplayName= ""{2}""", BackupSettings.ServiceName, commandLine, BackupSettings.ServiceDisplayName), output) <> 0 Then
                Return 1
            End If
            output.AppendLine("Service installed: " & BackupSettings.ServiceDisplayName & " (" & programFile & ")")
        End If
        ' The description and failure-action results are ignored, so they never fail the install.
        ' The failure actions reset after 86400 s (one day) and restart after 60000 ms twice.
        RunSc(String.Format("description {0} ""{1}""", BackupSettings.ServiceName, BackupSettings.ServiceDescription), output)
        ' restarts the backup process automatically after a crash
        RunSc(String.Format("failure {0} reset= 86400 actions= restart/60000/restart/60000", BackupSettings.ServiceName), output)

        ' The install reports success only if the service account could also be applied.
        Return If(ApplyServiceAccount(output), 0, 1)
    End Function

    ''' <summary>Sets the account the service runs under. With a user account
    ''' the backup process runs with the EPLAN license and can access network
    ''' shares, even when nobody is signed in.</summary>
    Private Shared Function ApplyServiceAccount(ByVal output As StringBuilder) As Boolean
        ' For any account other than LocalSystem, a pending password must exist and the
        ' logon-as-service right is granted before the account is set. LocalSystem is set with a
        ' Nothing password.
        Dim account As String = RunAccount.GetEffectiveAccount(BackupSettings.Load())
        Dim password As String = Nothing
        Try
            If account <> "LocalSystem" Then
                Dim detail As String = String.Empty
                password = RunAccount.TakePendingPassword(detail)
                If password.Length = 0 Then
                    output.AppendLine("The service account was not changed to " & account & ": " & detail & ".")
                    Return False
                End If
                RunAccount.GrantRight(account, "SeServiceLogonRight")
            End If
            RunAccount.SetServiceAccount(BackupSettings.ServiceName, account, password)
            output.AppendLine("The service runs as " & If(account = "LocalSystem", "Local System (no EPLAN license in most setups; projects on network shares are usually not reachable)", account & " (also when nobody is signed in)") & ".")
            ' A stopped service is left stopped, and the new account takes effect at its next
            ' start.
            Using service As New ServiceController(BackupSettings.ServiceName)
                If service.Status = ServiceControllerStatus.Running Then
                    ' the new account and rights only apply after a restart
                    ChangeState(False, output)
                    ChangeState(True, output)
                    output.AppendLine("Service restarted with the new account.")
                End If
            End Using
            Return True
        Catch ex As Exception
            output.AppendLine("The service account could not be set to " & account & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the service is absent, this is reported as success. Otherwise the service is stopped
    ''' first (that result is ignored) and then deleted, leaving the data folder in place.
    ''' </summary>
    Private Shared Function Uninstall(ByVal output As StringBuilder) As Integer
        If Not ServiceControl.IsInstalled() Then
            output.AppendLine("The service is not installed.")
            Return 0
        End If
        ChangeState(False, output)
        If RunSc("delete " & BackupSettings.ServiceName, output) <> 0 Then
            Return 1
        End If
        output.AppendLine("Service removed. Settings and logs stay in " & BackupSettings.GetDataFolder())
        Return 0
    End Function

    ''' <summary>
    ''' When the service is not installed, starting fails with 1 while stopping succeeds with 0.
    ''' Reaching the target state already also returns 0.
    ''' </summary>
    Private Shared Function ChangeState(ByVal start As Boolean, ByVal output As StringBuilder) As Integer
        If Not ServiceControl.IsInstalled() Then
            output.AppendLine("The service is not installed.")
            Return If(start, 1, 0)
        End If
        Using service As New ServiceController(BackupSettings.ServiceName)
            Dim target As ServiceControllerStatus = If(start, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            If service.Status = target Then
                output.AppendLine("Service is already " & target.ToString().ToLowerInvariant() & ".")
                Return 0
            End If
            If start Then
                service.Start()
            Else
                service.Stop()
            End If
            ' Waits up to 90 seconds. A timeout throws out of this method, so ExecuteCommand
            ' reports it as an ERROR with exit code 1.
            service.WaitForStatus(target, TimeSpan.FromSeconds(90))
            output.AppendLine("Service " & If(start, "started.", "stopped."))
        End Using
        Return 0
    End Function

    ''' <summary>Access to the data folder for the backup account even when that
    ''' is a user account which differs from the (elevated) admin account.</summary>
    Private Shared Sub PrepareDataFolder(ByVal output As StringBuilder)
        ' Grants Modify on the data folder, inherited by subfolders and files, to the effective
        ' backup account. LocalSystem uses its well-known SID and any other account is resolved by
        ' name. Any exception, such as from a name that cannot be resolved, becomes a warning and
        ' does not fail the command.
        Try
            Dim dataFolder As String = BackupSettings.GetDataFolder()
            Directory.CreateDirectory(dataFolder)
            Directory.CreateDirectory(BackupSettings.GetLogFolder())
            Dim security As DirectorySecurity = Directory.GetAccessControl(dataFolder)
            Dim account As String = RunAccount.GetEffectiveAccount(BackupSettings.Load())
            Dim backupAccount As IdentityReference = If(account = "LocalSystem", New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing), CType(New NTAccount(account), IdentityReference))
            security.AddAccessRule(New FileSystemAccessRule(backupAccount, FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
            Directory.SetAccessControl(dataFolder, security)
        Catch ex As Exception
            output.AppendLine("WARNING: rights on " & BackupSettings.GetDataFolder() & " could not be set: " & ex.Message)
        End Try
    End Sub

    Friend Shared Function RunSc(ByVal arguments As String, ByVal output As StringBuilder) As Integer
        ' sc.exe is taken from the system directory rather than found through the search path.
        Dim startInfo As New ProcessStartInfo(Path.Combine(Environment.SystemDirectory, "sc.exe"), arguments)
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardError = True
        Using scProcess As Process = Process.Start(startInfo)
            ' Both streams are read to the end before waiting. Their text is added to output only
            ' when the exit code is nonzero, and the exit code is returned to the caller.
            Dim text As String = scProcess.StandardOutput.ReadToEnd() & scProcess.StandardError.ReadToEnd()
            scProcess.WaitForExit(30000)
            If scProcess.ExitCode <> 0 Then
                output.AppendLine("sc " & arguments & " -> exit code " & scProcess.ExitCode.ToString() & ": " & text.Trim())
            End If
            Return scProcess.ExitCode
        End Using
    End Function

    ''' <summary>Starts an elevated copy of the program with the command and
    ''' waits for it; its result text is read from the result file.</summary>
    Public Shared Function RunElevated(ByVal command As String, ByRef resultText As String) As Boolean
        ' The old result file is deleted first so that a run which writes no file cannot return an
        ' earlier command's text.
        resultText = String.Empty
        Try
            If File.Exists(BackupSettings.GetServiceCommandResultFile()) Then
                File.Delete(BackupSettings.GetServiceCommandResultFile())
            End If
        Catch
        End Try

        Dim startInfo As New ProcessStartInfo(GetType(ServiceControl).Assembly.Location, command)
        startInfo.UseShellExecute = True
        ' The runas verb needs UseShellExecute = True and brings up the elevation prompt.
        startInfo.Verb = "runas"
        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        Try
            Using elevatedProcess As Process = Process.Start(startInfo)
                ' Waits with no timeout. Success means only that the elevated copy exited with
                ' code 0.
                elevatedProcess.WaitForExit()
                Try
                    If File.Exists(BackupSettings.GetServiceCommandResultFile()) Then
                        resultText = File.ReadAllText(BackupSettings.GetServiceCommandResultFile()).Trim()
                    End If
                Catch ex As Exception
                    resultText = "Result not readable: " & ex.Message
                End Try
                Return (elevatedProcess.ExitCode = 0)
            End Using
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            resultText = "Cancelled: administrator rights are needed for this action."
            Return False
        End Try
    End Function
End Class
