Imports System.IO.Compression

''' <summary>Jobs 6, 9, 12, 17 and 22: checking users, the backup run, /runnow and the mails.</summary>
Public Class BackupTests
    ''' <summary>
    ''' Returns the engine itself so that callers can read its LogFile and DescribeResult after the
    ''' run.
    ''' </summary>
    Private Shared Function ManualRun(settings As BackupSettings) As BackupEngine
        ' As "Run backup now" runs it: one check round, no waiting for users.
        Dim engine As New BackupEngine(settings, Nothing)
        ' StartLog comes before RunAll; later checks read engine.LogFile, so the run's lines must
        ' land in the log this call opens.
        engine.StartLog("Manual run (settings window)")
        engine.RunAll(False, Date.Now, True)
        Return engine
    End Function

    <Fact>
    Public Sub CheckUsersTellsFreeInUseAndMissingProjects()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Plant.elk")
        Assert.Equal(BackupEngine.ProjectState.Free, BackupEngine.CheckProject(project).State)
        ' Holding project.eod open for writing, while sharing it only for reading, stands for a
        ' running session; with MakeProject's single database file, the description reads "1 of
        ' 1".
        Using session As New FileStream(Path.Combine(data, "Plant.edb", "project.eod"), FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            Dim check As BackupEngine.ProjectCheckResult = BackupEngine.CheckProject(project)
            Assert.Equal(BackupEngine.ProjectState.InUse, check.State)
            Assert.StartsWith("In use: 1 of 1 database files", check.Describe())
        End Using
        ' A project path with no file behind it is NotFound, not Unknown.
        Assert.Equal(BackupEngine.ProjectState.NotFound, BackupEngine.CheckProject(Path.Combine(data, "Gone.elk")).State)
        File.Delete(Path.Combine(data, "Plant.edb", "project.eod"))
        ' With its only database file deleted, the project is reported as Unknown rather than
        ' Free.
        Assert.Equal(BackupEngine.ProjectState.Unknown, BackupEngine.CheckProject(project).State)
        ' A small project file may name its database folder in its first line.
        Directory.CreateDirectory(Path.Combine(data, "Data", "Other.edb"))
        ' The first line is a relative path, "Data/Other.edb", and it resolves against the project
        ' file's folder.
        File.WriteAllText(project, "Data" & Path.DirectorySeparatorChar & "Other.edb" & vbLf)
        Assert.Equal(Path.Combine(data, "Data", "Other.edb"), BackupEngine.ResolveEdbFolder(project))
    End Sub

    <Fact>
    Public Sub ZipCopyKeepsTheNewestBackupsAndAFixedNameIsReplaced()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Pump.elk")
        Dim folder As String = Path.Combine(data, "backups", "Pump")
        Directory.CreateDirectory(folder)
        ' Three old backups plus notes.txt; the run adds a fourth backup with today's stamp, so
        ' the two oldest must go.
        For Each old As String In {"Pump_20200101-000000.zip", "Pump_20200102-000000.zw1", "Pump_20200103-000000.zip", "notes.txt"}
            File.WriteAllText(Path.Combine(folder, old), "old")
        Next
        Dim settings As BackupSettings = WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"),
            "BackupMethod=ZipOnly", "KeepBackups=2")
        Dim engine As BackupEngine = ManualRun(settings)
        Assert.Equal("all projects backed up", engine.DescribeResult(True))
        Dim kept As String() = Directory.GetFiles(folder).Select(Function(file) Path.GetFileName(file)).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray()
        ' Trace: 0101.zip, 0102.zw1, 0103.zip and the new backup make four; keeping two leaves
        ' 0103.zip and the new one, plus notes.txt, which makes three.
        Assert.Equal(3, kept.Length)
        ' Ordinal order puts 20200103 before the newer stamp, and uppercase "Pump" before
        ' lowercase "notes", so kept(1) is the new archive.
        Assert.Equal("Pump_20200103-000000.zip", kept(0))
        Assert.Equal("notes.txt", kept(2))
        Using archive As ZipArchive = ZipFile.OpenRead(Path.Combine(folder, kept(1)))
            ' Entry.Name is the bare file name, so this checks the project file and its database
            ' file, not the folder prefix.
            Assert.Equal({"Pump.elk", "project.eod"}, archive.Entries.Select(Function(entry) entry.Name).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray())
        End Using

        ' SameFileName=1 with SubfolderPerProject=0 gives the fixed name Pump.zip directly in the
        ' destination folder.
        settings = WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "fixed"), "BackupMethod=ZipOnly", "SameFileName=1", "SubfolderPerProject=0")
        ManualRun(settings)
        File.WriteAllText(project, "EPLAN project, changed")
        ManualRun(settings)
        ' Two runs leave one file, and its content comes from the second run.
        Assert.Equal({Path.Combine(data, "fixed", "Pump.zip")}, Directory.GetFiles(Path.Combine(data, "fixed")))
        Using archive As ZipArchive = ZipFile.OpenRead(Path.Combine(data, "fixed", "Pump.zip")), reader As New StreamReader(archive.GetEntry("Pump.elk").Open())
            Assert.Equal("EPLAN project, changed", reader.ReadToEnd())
        End Using
        ' An empty archive never replaces the previous backup.
        File.WriteAllText(Path.Combine(data, "empty.zip"), String.Empty)
        ' A zero-byte file is no valid ZIP, so PublishArchive throws instead of copying it over
        ' Pump.zip.
        Assert.Throws(Of InvalidDataException)(Sub() BackupEngine.PublishArchive(Path.Combine(data, "empty.zip"), Path.Combine(data, "fixed", "Pump.zip")))
    End Sub

    <Fact>
    Public Sub EplanBacksUpWithTheProjectsOwnMainVersionOnly()
        Dim data As String = NewDataFolder()
        Dim exact As String = MakeProject(data, "Exact.elk", "2024.0.3.21408")
        Dim update As String = MakeProject(data, "Update.elk", "2024.0.2")
        Dim older As String = MakeProject(data, "Older.elk", "2023.0.1")
        Dim destination As String = Path.Combine(data, "backups")
        Dim settings As BackupSettings = WriteSettings(data, "Project=" & exact, "Project=" & update, "Project=" & older, "DestinationFolder=" & destination)
        Dim engine As BackupEngine = ManualRun(settings)
        Dim log As String = File.ReadAllText(engine.LogFile)
        ' The first three parts, 2024.0.3, match; the build number 21408 does not count.
        Assert.Contains("Exact: project version 2024.0.3.21408 -> EPLAN 2024.0.3 (same version)", log)
        ' Same main version 2024.0 with another update: the newest installed 2024.0.x is used.
        Assert.Contains("Update: project version 2024.0.2 -> EPLAN 2024.0.3 (newest installed update of main version 2024.0)", log)
        Assert.Contains("Older: project version 2023.0.1: no EPLAN backup - no EPLAN 2023.0.x installed", log)
        Assert.Single(Directory.GetFiles(Path.Combine(destination, "Exact"), "Exact_*.zw1"))
        Assert.Single(Directory.GetFiles(Path.Combine(destination, "Update"), "Update_*.zw1"))
        ' No 2023.0.x is installed, so the default method falls back to a ZIP copy for Older.
        Assert.Single(Directory.GetFiles(Path.Combine(destination, "Older"), "Older_*.zip"))

        ' "EPLAN backup only" makes no ZIP copy for the project EPLAN may not open.
        settings = WriteSettings(data, "Project=" & older, "DestinationFolder=" & Path.Combine(data, "eplan-only"), "BackupMethod=EplanOnly")
        ' With EplanOnly and no usable EPLAN, Older gets no backup at all, and the result names
        ' the failure.
        Assert.Equal("NOT all projects backed up", ManualRun(settings).DescribeResult(False))
        Assert.Empty(Directory.GetFiles(Path.Combine(data, "eplan-only", "Older")))

        Dim detail As String = String.Empty
        ' An empty project version selects no installation and explains itself with "unknown" in
        ' the detail.
        Assert.Null(EplanVersions.SelectForProject(String.Empty, EplanVersions.FindInstallations("Electric P8"), detail))
        Assert.Contains("unknown", detail)
    End Sub

    <Fact>
    Public Sub RunNowFromTheCommandLineBacksUpAndReportsFailures()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Line.elk")
        WriteSettings(data, "Project=" & project, "DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly", "ConfirmSeconds=0")
        Assert.Equal(0, RunProgram("/runnow"))
        Assert.Single(Directory.GetFiles(Path.Combine(data, "backups", "Line"), "Line_*.zip"))
        Dim progress As RunProgress = RunProgress.Load()
        Assert.False(progress.Running)
        Assert.Equal("all 1 backup(s) succeeded", progress.Result)

        WriteSettings(data, "Project=" & Path.Combine(data, "Missing.elk"), "DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly", "ConfirmSeconds=0")
        Assert.Equal(1, RunProgram("/runnow"))
        ' ProjectRunStatus is keyed by the project's full path and keeps the state name as text.
        Assert.Equal("NotFound", ProjectRunStatus.LoadAll()(Path.Combine(data, "Missing.elk")).State)
        ' A negative RepeatMinutes alone makes the settings unusable, so the run stops with exit
        ' code 2 and logs the error in the service log.
        File.WriteAllText(BackupSettings.GetSettingsFile(), "RepeatMinutes=-1")
        Assert.Equal(2, RunProgram("/runnow"))
        Assert.Contains("ERROR in /runnow", ServiceLog())
    End Sub

    <Fact>
    Public Sub FreeModeCapsAManualRunAtThreeProjects()
        Dim data As String = NewDataFolder()
        EnterFreeMode(data)
        Dim lines As New List(Of String) From {"DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly"}
        For Each name As String In {"A.elk", "B.elk", "C.elk", "D.elk"}
            lines.Add("Project=" & MakeProject(data, name))
        Next
        Dim engine As BackupEngine = ManualRun(WriteSettings(data, lines.ToArray()))
        ' D.elk, the fourth listed, is the one marked NotLicensed; A to C each get a folder under
        ' backups.
        Assert.Equal("NotLicensed", ProjectRunStatus.LoadAll()(Path.Combine(data, "D.elk")).State)
        Assert.Equal(3, Directory.GetDirectories(Path.Combine(data, "backups")).Length)
        Assert.Contains("License: Free mode (3 projects, 2 EPLAN versions)", File.ReadAllText(engine.LogFile))
    End Sub

    <Fact>
    Public Sub ReportMailCarriesTheResultTheReportAndTheLog()
        Dim data As String = NewDataFolder()
        Dim project As String = MakeProject(data, "Mailed.elk")
        Dim port As Integer
        Dim received As Task(Of String) = StartSmtpListener(port)
        Dim settings As BackupSettings = WriteSettings(data, "Project=" & project, "Project=" & Path.Combine(data, "Missing.elk"),
            "DestinationFolder=" & Path.Combine(data, "backups"), "BackupMethod=ZipOnly", "MailEnabled=1", "MailOnSuccess=0",
            "SmtpServer=127.0.0.1", "SmtpPort=" & port.ToString(), "SmtpUser=backup", "MailFrom=backup@example.com", "MailTo=admin@example.com; office@example.com")
        Dim engine As BackupEngine = ManualRun(settings)
        Assert.True(received.Wait(30000))
        Dim mail As String = received.Result
        Assert.Contains("admin@example.com", mail)
        Assert.Contains("office@example.com", mail)
        ' The mail carries an HTML part and a plain-text part, and names the run's log file.
        Assert.Contains("text/html", mail)
        Assert.Contains("text/plain", mail)
        Assert.Contains(Path.GetFileName(engine.LogFile), mail)
        Assert.Contains("Report mail sent.", File.ReadAllText(engine.LogFile))
    End Sub

    <Fact>
    Public Sub MailRecipientsAreCheckedAndTheTestMailIsSent()
        Assert.Equal({"a@example.com", "b@example.com"}, BackupEngine.SplitMailAddresses("a@example.com; b@example.com,A@example.com"))
        Assert.False(BackupEngine.IsValidMailAddress("Admin <a@example.com>"))
        ' A display-name form and a host name with no dot are both rejected.
        Assert.False(BackupEngine.IsValidMailAddress("a@localhost"))
        ' Missing fields are listed first, then the invalid addresses, joined by "; ".
        Assert.Equal("SMTP server, sender (From) missing; not a valid mail address: nobody", BackupEngine.GetMailProblem(New BackupSettings() With {.MailTo = "nobody"}))

        Dim port As Integer
        Dim received As Task(Of String) = StartSmtpListener(port)
        Dim settings As New BackupSettings() With {.SmtpServer = "127.0.0.1", .SmtpPort = port, .SmtpUser = "backup", .MailFrom = "backup@example.com", .MailTo = "admin@example.com"}
        Dim lines As New List(Of String)
        ' The last argument receives the progress lines; the first one names the subject, the
        ' recipients and the server:port before sending.
        BackupEngine.SendMail(settings, "[CalnoVik] Test mail", "This is a test mail", AddressOf lines.Add)
        Assert.True(received.Wait(30000))
        Assert.Contains("Test mail", received.Result)
        Assert.StartsWith("Sending mail '[CalnoVik] Test mail' to admin@example.com via 127.0.0.1:", lines(0))

        ' The window's test mail keeps the window open until the send has finished.
        Dim data As String = NewDataFolder()
        ' A fresh listener with a fresh port, since the previous one has already received its
        ' mail.
        received = StartSmtpListener(port)
        WriteSettings(data, "MailEnabled=1", "SmtpServer=127.0.0.1", "SmtpPort=" & port.ToString(), "SmtpUser=backup", "MailFrom=backup@example.com", "MailTo=admin@example.com")
        Using window As SettingsForm = OpenWindow()
            CallPrivate(window, "SendTestMail")
            Dim closing As New System.Windows.Forms.FormClosingEventArgs(System.Windows.Forms.CloseReason.UserClosing, False)
            CallPrivate(window, "FormClosingHandler", window, closing)
            ' While the test mail is still sending, the closing handler cancels the close.
            Assert.True(closing.Cancel)
            Assert.True(received.Wait(30000))
            ' DoEvents pumps the window's messages while m_TestMailSending is polled until it
            ' clears, within the limit of 30 passed to WaitFor.
            Assert.Single(CloseDialogsWhile(Sub() WaitFor(Function()
                                                              System.Windows.Forms.Application.DoEvents()
                                                              Return Not Field(Of Boolean)(window, "m_TestMailSending")
                                                          End Function, 30)))
            ' The status line reports the finished send, with the recipient's address.
            Assert.EndsWith("Test mail sent to admin@example.com.", StatusText(window))
        End Using
    End Sub
End Class
