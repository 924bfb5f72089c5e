Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

' The tests share the process's data folder variable, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Data folders, projects, settings, program runs and a loopback SMTP listener for the tests.</summary>
Friend Module TestSupport
    ''' <summary>The program and the stand-ins as the build lays them out.</summary>
    Public ReadOnly RunFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))

    Private m_Prepared As Boolean

    ''' <summary>A fresh, empty data folder for this test; the run folder is the working directory and on PATH, as the README runs the program.</summary>
    Public Function NewDataFolder() As String
        If Not m_Prepared Then
            Environment.SetEnvironmentVariable("PATH", RunFolder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
            m_Prepared = True
        End If
        Environment.CurrentDirectory = RunFolder
        Dim folder As String = Path.Combine(Path.GetTempPath(), "autobackup-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("ZENVINOR_AUTOBACKUP_DATA", folder)
        Return folder
    End Function

    ''' <summary>A project file with its .edb database folder, and ProjectInfo.xml when a version is given.</summary>
    Public Function MakeProject(folder As String, fileName As String, Optional eplanVersion As String = Nothing) As String
        Dim edb As String = Path.Combine(folder, Path.GetFileNameWithoutExtension(fileName) & ".edb")
        Directory.CreateDirectory(edb)
        File.WriteAllText(Path.Combine(edb, "project.eod"), "database")
        If eplanVersion IsNot Nothing Then
            File.WriteAllText(Path.Combine(edb, "ProjectInfo.xml"),
                "<?xml version=""1.0"" encoding=""utf-8""?><ProjectInfo><property name=""Eplan version of the last modification or update"">" & eplanVersion & "</property></ProjectInfo>")
        End If
        Dim projectFile As String = Path.Combine(folder, fileName)
        File.WriteAllText(projectFile, "EPLAN project")
        Return projectFile
    End Function

    ''' <summary>Writes the settings file by hand, as a user would.</summary>
    Public Function WriteSettings(dataFolder As String, ParamArray lines() As String) As BackupSettings
        File.WriteAllLines(Path.Combine(dataFolder, "AutoBackupAtNight.ini"), lines)
        Return BackupSettings.Load()
    End Function

    ''' <summary>Leaves Free mode the way the license dialog's "Remove license" does: no trial again.</summary>
    Public Sub EnterFreeMode(dataFolder As String)
        Directory.CreateDirectory(Path.Combine(dataFolder, "License"))
        File.WriteAllText(Path.Combine(dataFolder, "License", "license_unregistered.flag"), "removed")
    End Sub

    ''' <summary>Runs the program under Mono from the run folder with the test's data folder; returns its exit code.</summary>
    Public Function RunProgram(arguments As String, Optional timeoutSeconds As Integer = 120) As Integer
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(RunFolder, "AutoBackupAtNight.exe") & """ " & arguments) With {
            .UseShellExecute = False, .WorkingDirectory = RunFolder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using program As Process = Process.Start(start)
            program.StandardOutput.ReadToEnd()
            Assert.True(program.WaitForExit(timeoutSeconds * 1000), "the program did not finish: " & arguments)
            Return program.ExitCode
        End Using
    End Function

    Public Function ServiceLog() As String
        Dim logFile As String = Path.Combine(BackupSettings.GetLogFolder(), "Service.log")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), String.Empty)
    End Function

    ''' <summary>Waits until the condition holds, at most the given seconds.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim giveUpAt As Date = Date.Now.AddSeconds(seconds)
        While Not condition()
            If Date.Now > giveUpAt Then Return False
            Thread.Sleep(200)
        End While
        Return True
    End Function

    ''' <summary>Calls a member the window keeps private, as its own buttons and timers call it.</summary>
    Public Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static, Nothing, target, args)
    End Function

    Public Function GetPrivate(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>A one-message SMTP listener on loopback; the task ends with the received DATA text.</summary>
    Public Function StartSmtpListener(ByRef port As Integer) As Task(Of String)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Return Task.Run(Function()
                            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream(),
                                  reader As New StreamReader(stream, Encoding.ASCII), writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                                listener.Stop()
                                writer.WriteLine("220 localhost ready")
                                Dim data As New StringBuilder()
                                Do
                                    Dim line As String = reader.ReadLine()
                                    If line Is Nothing Then Exit Do
                                    Select Case line.Split(" "c)(0).ToUpperInvariant()
                                        Case "EHLO", "HELO" : writer.WriteLine("250 localhost")
                                        Case "DATA"
                                            writer.WriteLine("354 go ahead")
                                            line = reader.ReadLine()
                                            While line IsNot Nothing AndAlso line <> "."
                                                data.AppendLine(line)
                                                line = reader.ReadLine()
                                            End While
                                            writer.WriteLine("250 queued")
                                        Case "QUIT"
                                            writer.WriteLine("221 bye")
                                            Exit Do
                                        Case Else : writer.WriteLine("250 OK")
                                    End Select
                                Loop
                                Return data.ToString()
                            End Using
                        End Function)
    End Function
End Module

''' <summary>Opens the settings window as the program does, with its handle, and answers its modal dialogs.</summary>
Friend Module WindowSupport
    Public Function OpenWindow() As SettingsForm
        Dim window As New SettingsForm()
        ' The handles exist once the window is shown: selections and BeginInvoke need them.
        For Each control As Control In New Control() {window}.Concat(AllControls(window))
            Assert.NotEqual(IntPtr.Zero, control.Handle)
        Next
        Return window
    End Function

    Public Function Field(Of T)(window As Object, name As String) As T
        Return DirectCast(GetPrivate(window, name), T)
    End Function

    Public Function StatusText(window As SettingsForm) As String
        Return Field(Of Label)(window, "m_StatusLabel").Text
    End Function

    ''' <summary>Runs the work and closes every modal dialog it opens; returns the captions and texts the dialogs showed.</summary>
    Public Function CloseDialogsWhile(work As Action) As List(Of String)
        Dim seen As New List(Of String)
        Using timer As New System.Windows.Forms.Timer() With {.Interval = 300}
            AddHandler timer.Tick, Sub()
                                       For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(form) form.Modal).ToList()
                                           seen.Add(dialog.Text & ": " & String.Join(" | ", AllControls(dialog).Select(Function(control) control.Text)))
                                           dialog.Close()
                                       Next
                                   End Sub
            timer.Start()
            work()
        End Using
        Return seen
    End Function

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function
End Module
