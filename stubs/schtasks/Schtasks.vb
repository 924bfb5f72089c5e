' Stand-in for Windows' schtasks.exe, the command line of the Task Scheduler. It keeps each task's
' XML definition in the registry (Mono keeps one) under the Task Scheduler's TaskCache key, and
' answers the calls ScheduledTask makes: /Create /F /TN <name> /XML <file>, /Query /TN <name>
' [/XML], /Delete /F /TN <name> and /Run /TN <name>. It fires no triggers by itself: a task runs
' only through /Run.
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

Module Schtasks
    Private Const TasksKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Schedule\TaskCache\Tree\"

    Function Main(args As String()) As Integer
        Dim name As String = GetOption(args, "/TN")
        If name Is Nothing Then
            Console.WriteLine("ERROR: Invalid syntax. Use /Create, /Query, /Delete or /Run with /TN <name>.")
            Return 1
        End If
        Dim keyPath As String = TasksKey & name
        Dim xml As String
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
            xml = If(key Is Nothing, Nothing, CStr(key.GetValue("Xml")))
        End Using
        Select Case args(0).ToUpperInvariant()
            Case "/CREATE"
                If xml IsNot Nothing AndAlso Not HasSwitch(args, "/F") Then
                    Console.WriteLine("ERROR: Cannot create a file when that file already exists.")
                    Return 1
                End If
                Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(keyPath)
                    ' The file is UTF-16 with a byte order mark, which ReadAllText detects.
                    key.SetValue("Xml", File.ReadAllText(GetOption(args, "/XML")))
                End Using
                Console.WriteLine("SUCCESS: The scheduled task """ & name & """ has successfully been created.")
                Return 0
        End Select
        If xml Is Nothing Then
            Console.WriteLine("ERROR: The system cannot find the file specified.")
            Return 1
        End If
        Select Case args(0).ToUpperInvariant()
            Case "/QUERY"
                Console.WriteLine(If(HasSwitch(args, "/XML"), xml, "TaskName: \" & name & Environment.NewLine & "Status: Ready"))
            Case "/DELETE"
                Registry.LocalMachine.DeleteSubKeyTree(keyPath)
                Console.WriteLine("SUCCESS: The scheduled task """ & name & """ was successfully deleted.")
            Case "/RUN"
                Dim document As New XmlDocument()
                document.LoadXml(xml)
                Dim names As New XmlNamespaceManager(document.NameTable)
                names.AddNamespace("t", "http://schemas.microsoft.com/windows/2004/02/mit/task")
                Dim exec As XmlNode = document.SelectSingleNode("//t:Actions/t:Exec", names)
                ' The task runs on its own: its output does not go to this command's output.
                Process.Start(New ProcessStartInfo(exec.SelectSingleNode("t:Command", names).InnerText, If(exec.SelectSingleNode("t:Arguments", names)?.InnerText, String.Empty)) With {
                    .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True,
                    .WorkingDirectory = If(exec.SelectSingleNode("t:WorkingDirectory", names)?.InnerText, Environment.CurrentDirectory)}).Dispose()
                Console.WriteLine("SUCCESS: Attempted to run the scheduled task """ & name & """.")
            Case Else
                Console.WriteLine("ERROR: Invalid argument/option - '" & args(0) & "'.")
                Return 1
        End Select
        Return 0
    End Function

    Private Function HasSwitch(args As String(), switchName As String) As Boolean
        Return args.Any(Function(arg) arg.Equals(switchName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The value after the option, or Nothing.</summary>
    Private Function GetOption(args As String(), optionName As String) As String
        Dim index As Integer = Array.FindIndex(args, Function(arg) arg.Equals(optionName, StringComparison.OrdinalIgnoreCase))
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), Nothing)
    End Function
End Module
