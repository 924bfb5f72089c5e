' Stand-in for Windows' sc.exe, the command line of the Service Control Manager. It takes the verbs
' ServiceControl and RunAccount send (create, config, description, failure, delete) and keeps
' the service under HKLM\SYSTEM\CurrentControlSet\Services\<name> as Windows keeps it (Mono keeps
' a registry). Exit codes as sc's: 0, 1073 when the service exists already, 1060 when it does not.
Imports Microsoft.Win32

Module Sc
    Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"
    Private Const ServiceExists As Integer = 1073
    Private Const ServiceMissing As Integer = 1060
    Private Const InvalidCommandLine As Integer = 1639

    Function Main(args As String()) As Integer
        Dim verbs As String() = {"create", "config", "description", "failure", "delete"}
        If args.Length < 2 OrElse Not verbs.Contains(args(0).ToLowerInvariant()) Then
            Console.WriteLine("Usage: sc <create|config|description|failure|delete> <service> [option= value ...]")
            Return InvalidCommandLine
        End If
        Dim verb As String = args(0).ToLowerInvariant()
        Dim keyPath As String = ServicesKey & args(1)
        Dim exists As Boolean
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
            exists = key IsNot Nothing
        End Using
        If verb = "create" AndAlso exists Then
            Console.WriteLine("[SC] CreateService FAILED 1073:" & Environment.NewLine & Environment.NewLine & "The specified service already exists.")
            Return ServiceExists
        End If
        If verb <> "create" AndAlso Not exists Then
            Console.WriteLine("[SC] OpenService FAILED 1060:" & Environment.NewLine & Environment.NewLine & "The specified service does not exist as an installed service.")
            Return ServiceMissing
        End If
        If verb = "delete" Then
            Registry.LocalMachine.DeleteSubKeyTree(keyPath)
            Console.WriteLine("[SC] DeleteService SUCCESS")
            Return 0
        End If

        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(keyPath)
            If verb = "create" Then
                ' A new service runs in its own process as Local System and starts on demand.
                key.SetValue("Type", &H10, RegistryValueKind.DWord)
                key.SetValue("Start", 3, RegistryValueKind.DWord)
                key.SetValue("ObjectName", "LocalSystem")
            End If
            If verb = "description" Then key.SetValue("Description", String.Join(" ", args.Skip(2)))
            Dim resetPeriod As Integer = 0
            Dim actions As String() = Nothing
            ' Options come as pairs: "name=" and its value.
            For index As Integer = 2 To args.Length - 2 Step 2
                Dim value As String = args(index + 1)
                Select Case args(index).ToLowerInvariant()
                    Case "binpath=" : key.SetValue("ImagePath", value, RegistryValueKind.ExpandString)
                    Case "displayname=" : key.SetValue("DisplayName", value)
                    Case "obj=" : key.SetValue("ObjectName", value)
                    Case "password=" ' Windows keeps the password as a secret, not with the service.
                    Case "start="
                        key.SetValue("Start", Array.IndexOf({"boot", "system", "auto", "demand", "disabled"}, value.Replace("delayed-auto", "auto")), RegistryValueKind.DWord)
                        If value = "delayed-auto" Then key.SetValue("DelayedAutostart", 1, RegistryValueKind.DWord)
                    Case "reset=" : resetPeriod = Integer.Parse(value)
                    Case "actions=" : actions = value.Split("/"c)
                End Select
            Next
            If actions IsNot Nothing Then
                ' SERVICE_FAILURE_ACTIONS: reset period, reboot message, command, action count,
                ' action pointer, then each action's type and delay.
                Dim data As New List(Of Integer) From {resetPeriod, 0, 0, actions.Length \ 2, 1}
                For index As Integer = 0 To actions.Length - 2 Step 2
                    data.Add(Array.IndexOf({"", "restart", "reboot", "run"}, actions(index)))
                    data.Add(Integer.Parse(actions(index + 1)))
                Next
                key.SetValue("FailureActions", data.SelectMany(Function(number) BitConverter.GetBytes(number)).ToArray(), RegistryValueKind.Binary)
            End If
        End Using
        Console.WriteLine(If(verb = "create", "[SC] CreateService SUCCESS", If(verb = "config", "[SC] ChangeServiceConfig SUCCESS", "[SC] ChangeServiceConfig2 SUCCESS")))
        Return 0
    End Function
End Module
