' Stand-in for System.ServiceProcess.ServiceController, whose Mono version throws
' NotImplementedException. The installed services are the registry keys sc.exe writes under
' HKLM\SYSTEM\CurrentControlSet\Services. Start runs the service's binPath under Mono's service
' host mono-service, with a lock file of its own that holds the host's process ID; the service
' runs while that process lives, and Stop ends it with SIGTERM, on which mono-service calls OnStop.
Imports System.IO
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32

Public Class ServiceController
    Implements IDisposable

    Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"

    Public Sub New(name As String)
        ServiceName = name
    End Sub

    Public ReadOnly Property ServiceName As String

    Public Shared Function GetServices() As ServiceController()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If key Is Nothing Then Return New ServiceController() {}
            Return key.GetSubKeyNames().Select(Function(name) New ServiceController(name)).ToArray()
        End Using
    End Function

    Private ReadOnly Property LockFile As String
        Get
            Return Path.Combine(Path.GetTempPath(), "mono-service." & ServiceName & ".lock")
        End Get
    End Property

    ''' <summary>The process ID of the running service host, or 0.</summary>
    Private Function GetHostProcessId() As Integer
        Try
            Dim processId As Integer = Integer.Parse(File.ReadAllText(LockFile).Trim())
            If Not Process.GetProcessById(processId).HasExited Then Return processId
        Catch
        End Try
        Return 0
    End Function

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Return If(GetHostProcessId() <> 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
        End Get
    End Property

    ''' <summary>Runs the binPath ("program" arguments) under mono-service.</summary>
    Public Sub Start()
        Dim imagePath As String
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & ServiceName)
            If key Is Nothing Then Throw New InvalidOperationException("The service " & ServiceName & " is not installed.")
            imagePath = CStr(key.GetValue("ImagePath", String.Empty))
        End Using
        Dim parts As Match = Regex.Match(imagePath, "^\s*(""(?<program>[^""]+)""|(?<program>\S+))(?<arguments>.*)$")
        Dim program As String = parts.Groups("program").Value
        Using host As Process = Process.Start(New ProcessStartInfo("mono-service",
                String.Format("-l:{0} -d:{1} {2}{3}", LockFile, Path.GetDirectoryName(program), program, parts.Groups("arguments").Value)) With {.UseShellExecute = False})
            host.WaitForExit()
        End Using
    End Sub

    Public Sub [Stop]()
        Dim processId As Integer = GetHostProcessId()
        If processId = 0 Then Throw New InvalidOperationException("The service " & ServiceName & " is not running.")
        Using kill As Process = Process.Start(New ProcessStartInfo("kill", "-TERM " & processId.ToString()) With {.UseShellExecute = False})
            kill.WaitForExit()
        End Using
    End Sub

    Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
        Dim giveUpAt As Date = Date.Now.Add(timeout)
        While Status <> desiredStatus
            If Date.Now > giveUpAt Then Throw New System.ServiceProcess.TimeoutException("The service " & ServiceName & " did not reach " & desiredStatus.ToString() & " in time.")
            Thread.Sleep(250)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
