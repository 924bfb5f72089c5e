' Backs up a list of EPLAN projects. Each project is first probed for database files that another
' process holds open. It is then archived, either through the EPLAN command-line backup or as a
' ZIP copy, and old archives are rotated afterwards. RunAll drives the whole run: it takes an
' exclusive run lock, applies the license cap and the schedule, and loops through check rounds. In
' its Finally block it writes the summary, the per-project statuses, the schedule state, the
' progress and the report mail. Every log line goes into one shared in-memory buffer, is appended
' to a log file and is passed to LogSink; the report mail is built from that buffer.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions

Public Class BackupEngine

    ' Result of checking whether a user has a project open. One locked
    ' database file is enough to treat the project as in use.
    Public Class ProjectCheckResult
        Public Property ProjectFile As String = String.Empty
        Public Property EdbFolder As String = String.Empty
        Public Property State As ProjectState = ProjectState.Unknown
        ''' <summary>
        ''' Number of files probed. A value of zero together with a message marks a result that was
        ''' built without probing, such as the one RunAll substitutes when a user opens the project
        ''' during the backup copy.
        ''' </summary>
        Public Property CheckedFiles As Integer
        ''' <summary>
        ''' File names, not full paths, of the files that could not be opened exclusively; Describe
        ''' shows at most the first three.
        ''' </summary>
        Public Property LockedFiles As New List(Of String)
        Public Property Message As String = String.Empty

        ''' <summary>
        ''' Builds the one-line text that is logged for each check and reused as status detail. For
        ''' example, InUse with 2 of 5 files locked gives "In use: 2 of 5 ... (e.g. a.eod, b.lck)".
        ''' InUse with no probed files and a message shows only the message. Unknown falls to the
        ''' Else branch and gets the "Could not verify" prefix.
        ''' </summary>
        Public Function Describe() As String
            Select Case State
                Case ProjectState.Free
                    Return String.Format("No user has the project open ({0} database files checked).", CheckedFiles) &
                        (If(Message.Length > 0, " " & Message, String.Empty))
                Case ProjectState.InUse
                    If CheckedFiles = 0 AndAlso Message.Length > 0 Then
                        Return "In use: " & Message
                    Else
                        Return String.Format("In use: {0} of {1} database files are held open by an EPLAN session (e.g. {2}).", LockedFiles.Count, CheckedFiles,
                            String.Join(", ", LockedFiles.Take(3)))
                    End If
                Case ProjectState.NotFound
                    Return Message
                Case Else
                    Return "Could not verify: " & Message
            End Select
        End Function
    End Class

    ' Outcome of creating one project backup.
    Private Enum BackupOutcome
        Success
        Failed
        ''' <summary>
        ''' RunAll keeps a ProjectBusy project pending for the next round instead of counting it as
        ''' failed.
        ''' </summary>
        ProjectBusy
    End Enum

    Public Enum ProjectState
        Free
        InUse
        ''' <summary>
        ''' RunAll handles Unknown like InUse: the project stays pending and is checked again in the
        ''' next round.
        ''' </summary>
        Unknown
        NotFound
    End Enum

    ''' <summary>
    ''' Upper limit in seconds for WaitForArchive. The same value is also used to derive its
    ''' 10-second cut-off when no new file has appeared at all.
    ''' </summary>
    Private Const ArchiveWaitSeconds As Integer = 120
    ''' <summary>
    ''' Number of newest Backup_*.log files that CleanupOldLogs keeps; every older log file is
    ''' deleted.
    ''' </summary>
    Private Const KeepLogFiles As Integer = 120

    ' Filter for the project browse dialogs: all EPLAN project file types.
    Public Const ProjectFileFilter As String =
        "EPLAN projects (*.elk;*.ell;*.elr;*.els;*.elp;*.elx;*.ela)|*.elk;*.ell;*.elr;*.els;*.elp;*.elx;*.ela|" &
        "All files (*.*)|*.*"

    ''' <summary>
    ''' Only files with these extensions in an unpacked project's .edb folder are probed, so only
    ''' they decide whether the project is in use.
    ''' </summary>
    Shared ReadOnly DatabaseExtensions() As String = {".eod", ".eox", ".lck"}

    ' The EPLAN project files.
    Public Shared ReadOnly ProjectExtensions() As String = {".elk", ".ell", ".elr", ".els", ".elp", ".elx", ".ela"}

    ' Packed (zipped) project files: EPLAN cannot open them, they are
    ' backed up as ZIP copy only.
    Private Shared ReadOnly PackedProjectExtensions() As String = {".elp", ".elx", ".ela"}

    ''' <summary>
    ''' Case-insensitive test on the extension alone. A null path is treated as empty and gives
    ''' False, as in IsPackedProject below.
    ''' </summary>
    Public Shared Function IsProjectFile(filePath As String) As Boolean
        Return ProjectExtensions.Contains(Path.GetExtension(If(filePath, String.Empty)), StringComparer.OrdinalIgnoreCase)
    End Function

    Public Shared Function IsPackedProject(projectFile As String) As Boolean
        Return PackedProjectExtensions.Contains(Path.GetExtension(If(projectFile, String.Empty)), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares the lower-case extension, so ".ELK" and ".elk" map to the same text used in log
    ''' lines and check messages.
    ''' </summary>
    Public Shared Function GetProjectTypeName(projectFile As String) As String
        Select Case Path.GetExtension(If(projectFile, String.Empty)).ToLowerInvariant()
            Case ".elk" : Return "EPLAN project"
            Case ".ell" : Return "revision project"
            Case ".elr" : Return "completed / reference project"
            Case ".els" : Return "filed-off project"
            Case ".elp" : Return "zipped project"
            Case ".elx" : Return "filed-off, zipped project"
            Case ".ela" : Return "archived project"
            Case Else : Return "unknown project type"
        End Select
    End Function

    Private ReadOnly m_Settings As BackupSettings
    ''' <summary>
    ''' Signalled by the host to stop. When it is Nothing, nothing can cancel a run, and
    ''' WaitOrCancel simply sleeps.
    ''' </summary>
    Private ReadOnly m_Cancel As System.Threading.WaitHandle
    ''' <summary>
    ''' The complete log of this engine instance, guarded by m_LogSync. It is the source of the mail
    ''' attachment and of the report's error lines.
    ''' </summary>
    Private ReadOnly m_LogText As New StringBuilder()
    Private ReadOnly m_LogSync As New Object()
    Private m_LogFile As String = String.Empty
    ''' <summary>
    ''' Set after the first failed file append. From then on, lines go only to memory and to
    ''' LogSink.
    ''' </summary>
    Private m_LogWriteFailed As Boolean
    Private m_Mode As String = String.Empty
    ''' <summary>
    ''' Stays Nothing until RunAll creates it. Every progress helper returns early while it is
    ''' Nothing.
    ''' </summary>
    Private m_Progress As RunProgress
    ''' <summary>
    ''' Time of the last progress save; PublishProgress uses it to throttle unforced writes.
    ''' </summary>
    Private m_LastProgressWrite As Date = Date.MinValue
    ''' <summary>
    ''' Statuses of the current run in project order. SetProjectStatus changes entries in place, and
    ''' SaveProjectStatuses merges them into the saved results of all projects.
    ''' </summary>
    Private ReadOnly m_ProjectStatuses As New List(Of ProjectRunStatus)
    ''' <summary>
    ''' Discovered on the first automatic EPLAN selection and reused for every later project handled
    ''' by this engine.
    ''' </summary>
    Private m_Installations As List(Of EplanInstallation)
    Private m_License As LicenseInfo
    ''' <summary>
    ''' Due projects that are still in use at the end of a scheduled run while their own deadline
    ''' lies ahead. They are left out of the failure count, the report rows and the final "Stopped"
    ''' marking.
    ''' </summary>
    Private ReadOnly m_DeferredProjects As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' Receives every log line, e.g. for the event log of the Windows
    ' service. Other hosts can leave this empty.
    Public Property LogSink As Action(Of String)

    Public Sub New(settings As BackupSettings, cancel As System.Threading.WaitHandle)
        m_Settings = settings
        m_Cancel = cancel
    End Sub

    Public ReadOnly Property LogFile As String
        Get
            Return m_LogFile
        End Get
    End Property

    ' Number of projects withheld from the complete result and still owned
    ' by their independently running wait phase.
    Public ReadOnly Property WaitingProjects As Integer
        Get
            Return m_DeferredProjects.Count
        End Get
    End Property

    ''' <summary>
    ''' Reads the set filled by the most recent RunAll, so it describes only that run. For example,
    ''' with 2 deferred projects and no problems it reports "check round completed; 2 project(s)
    ''' still in use ...".
    ''' </summary>
    Public Function DescribeResult(allSucceeded As Boolean) As String
        If WaitingProjects > 0 Then
            Return If(allSucceeded, "check round completed", "check round completed with problems") &
                "; " & WaitingProjects.ToString() & " project(s) still in use, independent retries scheduled"
        Else
            Return If(allSucceeded, "all projects backed up", "NOT all projects backed up")
        End If
    End Function

#Region "Log"

    ''' <summary>
    ''' Sets the mode and the log file that RunAll and the report use; without this call both stay
    ''' empty and logging happens in memory only. The file name carries the start time to the
    ''' second.
    ''' </summary>
    Public Sub StartLog(mode As String)
        m_Mode = mode
        Try
            Directory.CreateDirectory(BackupSettings.GetLogFolder())
            m_LogFile = Path.Combine(BackupSettings.GetLogFolder(),
                "Backup_" & Date.Now.ToString("yyyyMMdd-HHmmss") & ".log")
        Catch
            ' The run still continues when the log folder cannot be created; Log then writes to
            ' memory and to LogSink only.
            m_LogFile = String.Empty
        End Try
        Log("=== Auto Backup " & GetType(BackupEngine).Assembly.GetName().Version.ToString() & " - " & mode & " ===")
        Log("Computer / account: " & Environment.MachineName & " / " & Environment.UserDomainName & "\" & Environment.UserName)
        Log("Settings file:      " & BackupSettings.GetSettingsFile())
        Log("Log file:           " & If(m_LogFile.Length > 0, m_LogFile,
            "(log folder not writable, log kept in memory only)"))
        ' Runs after the header lines have been appended, so the current log file already exists
        ' and counts among the kept files.
        CleanupOldLogs()
    End Sub

    ''' <summary>
    ''' Timestamps the line and appends it to the memory buffer. While writing still works, it also
    ''' appends the line to the log file. Both happen under m_LogSync, so concurrent callers do not
    ''' interleave. The first failed append disables file writing for good and leaves a warning in
    ''' memory only. LogSink is called outside the lock, and any exception it throws is swallowed so
    ''' that the backup goes on.
    ''' </summary>
    Public Sub Log(message As String)
        Dim line As String = "[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " & message
        SyncLock m_LogSync
            m_LogText.AppendLine(line)
            If m_LogFile.Length > 0 AndAlso Not m_LogWriteFailed Then
                Try
                    File.AppendAllText(m_LogFile, line & Environment.NewLine)
                Catch ex As Exception
                    m_LogWriteFailed = True
                    m_LogText.AppendLine("[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] WARNING: writing the log file failed, log kept in memory only: " & ex.Message)
                End Try
            End If
        End SyncLock
        ' The owner of the LogSink (the Windows service) receives every
        ' line, e.g. to write it to the event log.
        If LogSink IsNot Nothing Then
            Try
                LogSink.Invoke(line)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Log names carry a yyyyMMdd-HHmmss stamp, so a descending name sort puts the newest first.
    ''' With 130 files, the 10 oldest are deleted. A failed delete ends the cleanup at that file and
    ''' is only logged.
    ''' </summary>
    Private Sub CleanupOldLogs()
        Try
            Dim files As List(Of FileInfo) =
                (New DirectoryInfo(BackupSettings.GetLogFolder())).GetFiles("Backup_*.log").
                    OrderByDescending(Function(file As FileInfo) file.Name, StringComparer.OrdinalIgnoreCase).ToList()
            For Each file As FileInfo In files.Skip(KeepLogFiles)
                file.Delete()
            Next
        Catch ex As Exception
            Log("WARNING: old log files could not be cleaned up: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Backup run"

    ' Runs the backup of all projects. With waitForUsers set, projects in
    ' use are checked again every retry interval until the deadline. A
    ' scheduled run handles only due projects, claims them first and leaves
    ' projects still in use to their own retry. Returns true when no project
    ' failed or was skipped.
    Public Function RunAll(waitForUsers As Boolean, deadline As Date, sendMail As Boolean,
            Optional scheduled As Boolean = False) As Boolean
        Dim succeeded As Integer = 0
        Dim failures As Integer = 0
        Dim summary As New List(Of String)
        ' Held open for the whole run and disposed last in the Finally block. While it is open,
        ' AcquireRunLock returns Nothing for any other run, in this or another process.
        Dim runLock As FileStream = Nothing
        ' Schedule state of a scheduled run. The same list object is saved once after claiming and
        ' again with the outcomes in the Finally block.
        Dim claimedSchedule As List(Of ProjectScheduleState) = Nothing
        Dim projectPlans As Dictionary(Of String, RunPlan) = Nothing
        ' Entries claimed by this run; the Finally block sets Completed and NextAttempt on each of
        ' them.
        Dim startedSchedule As New List(Of ProjectScheduleState)
        ' Exactly one run writes the service state, summary and report at
        ' a time. Independent project waits stay out of the final result.
        Try
            ' Returning early here still passes through the Finally block, which logs the summary
            ' and result of the skipped run.
            runLock = AcquireRunLock()
            If runLock Is Nothing Then
                Log("ERROR: another backup run is active (service or settings window); this run is skipped.")
                failures += 1 : Return False
            End If

            ' The license is read anew on every run. It decides the project cap, the number of
            ' usable EPLAN versions and whether unattended run modes may start.
            m_License = LicenseService.GetLicense(True)
            Log("License: " & m_License.Describe() &
                " - machine ID " & LicenseService.GetMachineId())
            If m_License.Problem.Length > 0 Then
                Log("WARNING: the license file is not valid: " & m_License.Problem & " (" & LicenseService.GetLicenseFile() & ")")
            End If
            If m_License.InGrace Then
                Log("WARNING: the license has expired; it keeps working until the end of the grace period. Renew the license.")
            End If

            ' The exception is caught by the outer Catch, which adds an ERROR summary line and
            ' makes the run return False.
            If scheduled AndAlso m_Settings.RunMode <> RunModeKind.Window AndAlso Not m_License.AllowsUnattended Then
                Throw New InvalidOperationException("Windows service and Task Scheduler require a valid CalnoVik license or an active trial. Every Auto Backup license includes both modes. In Free mode, choose 'This window' or run a manual backup.")
            End If

            ' The license caps the backed-up projects. The complete saved project
            ' list with its times remains valid; projects beyond the licensed
            ' number are only skipped.
            Dim licensedProjects As HashSet(Of String) =
                New HashSet(Of String)(m_Settings.Projects.Take(m_License.MaxProjects).
                    Select(Function(path As String) NormalizePath(path)), StringComparer.OrdinalIgnoreCase)
            ' The license cap takes the first MaxProjects entries of the raw saved list, so blank
            ' or duplicate entries among them still use licensed slots. The deferred set is
            ' cleared so that WaitingProjects refers to this run only.
            m_DeferredProjects.Clear()

            ' Normalized in the settings object itself, so GetBackupFolder and the log lines below
            ' use the full path.
            m_Settings.DestinationFolder = NormalizePath(m_Settings.DestinationFolder)
            ' Blank entries are dropped and paths expanded to full, trimmed paths before
            ' duplicates are removed case-insensitively. For example, "C:\P\a.elk" and "c:\p\A.ELK
            ' " count as one project.
            Dim projects As List(Of String) =
                (From projectFile As String In m_Settings.Projects
                 Where Not String.IsNullOrWhiteSpace(projectFile)
                 Select NormalizePath(projectFile)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            ' With fixed file names, each project writes <backup folder>\<project name>.zip or
            ' .zw1. Two projects with the same name and type, such as D:\A\x.elk and E:\B\x.elk,
            ' both map to <destination>\x, or to <destination>\x\x with subfolders. The run is
            ' refused before anything is written.
            If m_Settings.SameFileName AndAlso projects.
                    GroupBy(Function(path As String) GetBackupFolder(m_Settings, path) & "\" & GetProjectName(path),
                        StringComparer.OrdinalIgnoreCase).
                    Any(Function(sameTarget As IGrouping(Of String, String)) sameTarget.Count() > 1) Then
                Throw New InvalidOperationException("Fixed filenames would overwrite another project's backup. Projects with identical names must use separate destinations or timestamped filenames.")
            End If
            ' Only projects that have a plan whose RunAt is not later than now remain; a project
            ' without a plan is left out of this run.
            If scheduled Then
                claimedSchedule = ProjectScheduler.LoadState()
                projectPlans = ProjectScheduler.GetPlans(m_Settings, claimedSchedule, Date.Now)
                projects = (From path As String In projects
                            Where projectPlans.ContainsKey(path) AndAlso
                                  Not projectPlans(path).RunAt > Date.Now).ToList()
                ' A run with nothing due counts as success. The Finally block still runs, but
                ' because nothing was claimed it saves no schedule state.
                If projects.Count = 0 Then
                    Log("No projects due; no backup or report mail.")
                    Return True
                End If
                ' The run's deadline becomes the latest deadline among the due projects. A
                ' scheduled run does not wait between rounds; projects still in use are left to
                ' their own scheduled retry.
                deadline = projects.Select(Of Date)(Function(path As String) projectPlans(path).Deadline).Max()
                waitForUsers = False
                ' Every due project is claimed, and the claims are saved before any check or
                ' backup starts.
                For Each path As String In projects
                    startedSchedule.Add(ProjectScheduler.Claim(
                        m_Settings, claimedSchedule, path, projectPlans(path), Date.Now))
                Next
                ProjectScheduler.SaveState(claimedSchedule)
            End If
            ' Total counts every project of the run, including unlicensed ones, because Done later
            ' counts every project that is no longer pending.
            m_Progress = New RunProgress() With {
                .Running = True, .Mode = m_Mode,
                .ProcessId = Diagnostics.Process.GetCurrentProcess().Id, .StartedAt = Date.Now,
                .Deadline = deadline, .LogFile = m_LogFile, .Total = projects.Count}
            SetProgressPhase(String.Empty, "Starting")
            ' Every project starts as "Pending", so the saved results show the whole run from the
            ' beginning.
            m_ProjectStatuses.Clear()
            For Each path As String In projects
                m_ProjectStatuses.Add(New ProjectRunStatus() With {.ProjectFile = path, .State = "Pending", .Time = Date.Now})
            Next
            SaveProjectStatuses()
            Log(String.Format("Projects: {0}, destination: {1}, method: {2}, keep backups: {3}", projects.Count, m_Settings.DestinationFolder,
                m_Settings.BackupMethod, If(m_Settings.KeepBackups <> 0, m_Settings.KeepBackups.ToString(), "all")))

            ' Checked after the progress and statuses are set up, so even an empty list is
            ' published as a run.
            If projects.Count = 0 Then
                Log("ERROR: no projects configured. Add projects in the settings window.")
                failures += 1 : Return False
            End If
            If String.IsNullOrWhiteSpace(m_Settings.DestinationFolder) Then
                Log("ERROR: no destination folder configured.")
                failures += 1 : Return False
            End If

            ' Creating the folder also tests that the destination is reachable with this account's
            ' rights before any project is touched.
            Try
                Directory.CreateDirectory(m_Settings.DestinationFolder)
            Catch ex As Exception
                Log("ERROR: destination folder not reachable for account " & Environment.UserDomainName & "\" & Environment.UserName & ": " &
                    m_Settings.DestinationFolder & " - " & ex.Message)
                failures += 1 : Return False
            End Try

            Dim pending As New List(Of String)(projects)
            ' Latest check result per project. It provides the detail text for projects still
            ' pending after the rounds.
            Dim checks As New Dictionary(Of String, ProjectCheckResult)(StringComparer.OrdinalIgnoreCase)
            ' A saved project list with more paths than the license allows
            ' never writes a backup for any overflow path.
            Dim overflowProjects As String() = projects.Where(Function(path As String) Not licensedProjects.Contains(path)).ToArray()
            ' Unlicensed projects fail at once and never reach a check round. For example, with
            ' MaxProjects 3 and five clean entries, the last two become NotLicensed and count as 2
            ' failures.
            If overflowProjects.Length > 0 Then
                Log(String.Format("WARNING: NOT LICENSED: only the first {0} projects of the complete saved list are licensed.",
                    m_License.MaxProjects))
                For Each path As String In overflowProjects
                    summary.Add("NOT LICENSED " & path & " - the license allows " & m_License.MaxProjects.ToString() & " projects")
                    failures += 1
                    pending.Remove(path)
                    SetProjectStatus(path, "NotLicensed",
                        "the license allows " & m_License.MaxProjects.ToString() & " projects (" & m_License.Describe() & ")")
                Next
                ' Here the only projects no longer pending are the unlicensed ones, so Done equals
                ' their number.
                UpdateProgressCounts(projects.Count - pending.Count, 0, failures)
            End If

            Dim round As Integer = 0

            If waitForUsers Then
                Log(String.Format("Waiting for users until {0:yyyy-MM-dd HH:mm}, checking every {1} minutes.",
                    deadline, m_Settings.RetryIntervalMinutes))
            End If
            ' One iteration is one check round over every project still pending; later rounds
            ' happen only when waitForUsers is set.
            Do
                round += 1
                Log(String.Format("--- Check round {0} ({1} project(s) pending) ---", round, pending.Count))

                ' Iterates over a snapshot, because projects are removed from pending inside the
                ' loop.
                For Each projectFile As String In pending.ToArray()
                    ' Cancellation leaves the remaining projects pending, and they are marked
                    ' Stopped after the loop.
                    If IsCancelled() Then Exit For
                    SetProgressPhase(projectFile, "Checking users")
                    SetProjectStatus(projectFile, "Checking", String.Empty)
                    Dim check As ProjectCheckResult = CheckProject(projectFile)
                    checks(projectFile) = check
                    Log(GetProjectName(projectFile) & ": " & check.Describe())

                    Select Case check.State
                        Case ProjectState.NotFound
                            summary.Add("FAILED   " & projectFile & " - " & check.Message)
                            failures += 1 : pending.Remove(projectFile)
                            SetProjectStatus(projectFile, "NotFound", check.Message)
                        ' Both states keep the project pending, and it is checked again in the
                        ' next round, if one follows.
                        Case ProjectState.InUse, ProjectState.Unknown
                            SetProjectStatus(projectFile, "InUse", check.Describe())
                        Case ProjectState.Free
                            ' In waiting or scheduled mode, a free project is checked once more
                            ' after ConfirmSeconds, so a user who opens it right after the first
                            ' check is noticed. A manual single round backs up at once.
                            If waitForUsers OrElse scheduled Then
                                If m_Settings.ConfirmSeconds > 0 Then
                                    Log(String.Format("{0}: checking again in {1} seconds to confirm nobody is opening it.",
                                        GetProjectName(projectFile), m_Settings.ConfirmSeconds))
                                    SetProgressPhase(projectFile,
                                        String.Format("Confirming nobody opens it ({0} s)", m_Settings.ConfirmSeconds))
                                    SetProjectStatus(projectFile, "Confirming",
                                        String.Format("checking again after {0} seconds", m_Settings.ConfirmSeconds))
                                    ' Cancellation during the confirmation wait ends the round,
                                    ' and the project stays pending.
                                    If WaitOrCancel(m_Settings.ConfirmSeconds) Then Exit For
                                    check = CheckProject(projectFile)
                                    checks(projectFile) = check
                                    Log(GetProjectName(projectFile) & ": " & check.Describe())
                                    If check.State <> ProjectState.Free Then
                                        SetProjectStatus(projectFile, "InUse", check.Describe())
                                        ' Skips the backup and the progress update for this
                                        ' project; it stays pending for the next round.
                                        Continue For
                                    End If
                                End If
                            End If
                            Dim archiveFile As String = String.Empty
                            SetProjectStatus(projectFile, "BackingUp", m_Settings.BackupMethod.ToString())
                            ' archiveFile receives the path of the written archive, which becomes
                            ' the detail of the OK status.
                            Select Case BackupProject(projectFile, archiveFile)
                                Case BackupOutcome.Success
                                    summary.Add("OK       " & projectFile & " -> " & archiveFile)
                                    succeeded += 1 : pending.Remove(projectFile)
                                    SetProjectStatus(projectFile, "OK", archiveFile)
                                Case BackupOutcome.ProjectBusy
                                    ' A project file opened during the backup copy
                                    ' overrules the check result: the backup is
                                    ' retried in the next round.
                                    checks(projectFile) = New ProjectCheckResult() With {
                                        .ProjectFile = projectFile, .State = ProjectState.InUse,
                                        .Message = "a project file was opened by a user during the backup copy"}
                                    Log(GetProjectName(projectFile) & ": a user opened the project during the backup; it stays pending.")
                                    SetProjectStatus(projectFile, "InUse", "a user opened the project during the backup copy")
                                Case Else
                                    summary.Add("FAILED   " & projectFile & " - backup failed, see the log above")
                                    failures += 1 : pending.Remove(projectFile)
                                    SetProjectStatus(projectFile, "Failed",
                                        "backup failed, see the log")
                            End Select
                    End Select
                    ' Done is the number of projects no longer pending, failures included. For
                    ' example, 5 projects with 2 still pending give Done 3.
                    UpdateProgressCounts(projects.Count - pending.Count, succeeded, failures)
                Next

                If IsCancelled() Then
                    Log("Run aborted: the service is stopping.") : Exit Do
                End If
                ' Without waitForUsers exactly one round is made. A scheduled run has cleared
                ' waitForUsers above for this reason.
                If pending.Count = 0 OrElse Not waitForUsers Then Exit Do

                Dim roundCompleted As Date = Date.Now
                ' Another round is started only if it can begin before the deadline. For example,
                ' a round ending at 17:55 with a 10-minute interval and an 18:00 deadline stops
                ' waiting.
                Dim nextCheck As Date = roundCompleted.AddMinutes(m_Settings.RetryIntervalMinutes)
                If nextCheck > deadline Then
                    Log(String.Format("Stop waiting at {0:HH:mm} reached before the next check.", deadline)) : Exit Do
                End If
                Log(String.Format("Still in use: {0}. Next check at {1:HH:mm}.",
                    String.Join(", ", pending.Select(Function(projectFile) GetProjectName(projectFile))), nextCheck))
                m_Progress.NextCheckAt = nextCheck
                SetProgressPhase(String.Empty, String.Format("Waiting for users: {0} project(s) still open", pending.Count))

                ' The next round starts only after the configured interval.
                If WaitOrCancel(m_Settings.RetryIntervalMinutes * 60) Then
                    Log("Run aborted: the service is stopping.") : Exit Do
                End If
            Loop

            ' Each project still pending is either deferred or skipped. In a scheduled run that
            ' was not cancelled and whose own deadline lies ahead, it stays with its schedule and
            ' is not a failure. Otherwise it counts as a failure, marked Stopped after
            ' cancellation and Skipped after the deadline.
            For Each projectFile As String In pending
                ' "not checked" applies when cancellation came before the project's first check.
                Dim lastDetail As String =
                    If(checks.ContainsKey(projectFile), checks(projectFile).Describe(), "not checked")
                If scheduled AndAlso Not IsCancelled() AndAlso
                   Date.Now < projectPlans(projectFile).Deadline Then
                    ' This due project now owns its waiting phase and
                    ' deliberately stays out of the completed run result.
                    m_DeferredProjects.Add(projectFile)
                    SetProjectStatus(projectFile, "InUse",
                        lastDetail & "; next scheduled check in " & m_Settings.RetryIntervalMinutes.ToString() & " minutes")
                    summary.Add("WAITING  " & projectFile & " - " & lastDetail)
                Else
                    summary.Add("SKIPPED  " & projectFile & " - " & lastDetail)
                    failures += 1
                    SetProjectStatus(projectFile,
                        If(IsCancelled(), "Stopped", "Skipped"),
                        If(IsCancelled(), "the service stopped during the run", lastDetail))
                End If
            Next
        Catch ex As Exception
            ' Any exception of the run, including the refusals thrown above, ends up here as one
            ' failure with a summary line.
            Log("ERROR: " & ex.ToString()) : summary.Add("ERROR    " & ex.Message) : failures += 1
        Finally
            ' Runs for every outcome, including the early returns, so a summary and result line
            ' are always logged.
            Log("--- Summary ---")
            For Each line As String In summary
                Log(line)
            Next
            ' A run counts as fully successful only with no failures and no deferred projects. For
            ' example, 3 OK, 1 skipped and 1 deferred give "3 succeeded, 1 failed/skipped, 1
            ' waiting for users".
            Dim resultText As String =
                If(failures = 0 AndAlso m_DeferredProjects.Count = 0,
                    String.Format("all {0} backup(s) succeeded", succeeded),
                    String.Format("{0} backup(s) succeeded, {1} failed/skipped, {2} waiting for users", succeeded, failures, m_DeferredProjects.Count))
            Log("RESULT: " & resultText)
            ' Any status that IsFinal does not accept and that is not deferred is set to Stopped,
            ' so no project keeps an intermediate state such as "Checking" after the run.
            For Each status As ProjectRunStatus In m_ProjectStatuses.
                    Where(Function(item As ProjectRunStatus) Not item.IsFinal() AndAlso
                          Not m_DeferredProjects.Contains(item.ProjectFile)).ToList()
                SetProjectStatus(status.ProjectFile, "Stopped", "the run ended before this project was finished")
            Next
            Try
                ' Record the outcome of every claimed project. Every
                ' independent timer has its own next interval.
                For Each scheduleState As ProjectScheduleState In startedSchedule
                    ' Completed is True for every claimed project except the deferred ones.
                    ' NextAttempt is now plus the retry interval, capped at the project's
                    ' deadline. For example, at 17:50 with a 15-minute interval and an 18:00
                    ' deadline it becomes 18:00.
                    scheduleState.Completed = Not m_DeferredProjects.Contains(scheduleState.ProjectFile)
                    scheduleState.NextAttempt =
                        If(Date.Now.AddMinutes(m_Settings.RetryIntervalMinutes) >= scheduleState.Deadline,
                           scheduleState.Deadline, Date.Now.AddMinutes(m_Settings.RetryIntervalMinutes))
                Next
                ' A failure here counts as a failure of the run but does not stop the progress
                ' release and the mail below.
                If startedSchedule.Count > 0 Then ProjectScheduler.SaveState(claimedSchedule)
            Catch scheduleEx As Exception
                failures += 1
                Log("ERROR saving project schedule state: " & scheduleEx.ToString())
            End Try
            Try
                ' First release the state and then start the lengthier report.
                FinishProgress(succeeded, failures + m_DeferredProjects.Count, resultText)
                If sendMail Then
                    ' A scheduled run mails only if at least one of its projects is not deferred.
                    ' If all due projects are still waiting, no report is sent yet.
                    If Not scheduled OrElse m_ProjectStatuses.Any(
                            Function(item As ProjectRunStatus) Not m_DeferredProjects.Contains(item.ProjectFile)) Then
                        SendReportMail(failures = 0, succeeded, failures)
                    End If
                End If
            Finally
                ' Released only after the report mail, so no second run can start while this run
                ' is still mailing.
                If runLock IsNot Nothing Then runLock.Dispose()
            End Try
        End Try

        ' Deferred projects are not failures, so a scheduled run that only defers projects returns
        ' True.
        Return failures = 0
    End Function

    ' Publishes the current phase of the run. An empty projectFile clears
    ' the current project.
    Private Sub SetProgressPhase(projectFile As String, phase As String)
        ' A phase change is always saved (forced) and resets the step counters of the previous
        ' phase.
        If m_Progress Is Nothing Then Return
        m_Progress.CurrentProject = If(String.IsNullOrEmpty(projectFile), String.Empty, GetProjectName(projectFile))
        m_Progress.Phase = phase
        m_Progress.PhaseStartedAt = Date.Now
        m_Progress.SubDone = 0
        m_Progress.SubTotal = 0
        PublishProgress(True)
    End Sub

    ' Updates the status of one project of this run and saves all statuses.
    Private Sub SetProjectStatus(projectFile As String, state As String, detail As String)
        ' Case-insensitive lookup; a path that is not part of this run is ignored.
        Dim item As ProjectRunStatus = m_ProjectStatuses.FirstOrDefault(
            Function(status As ProjectRunStatus) _
                String.Equals(status.ProjectFile, projectFile, StringComparison.OrdinalIgnoreCase))
        If item Is Nothing Then Return
        item.State = state
        item.Detail = detail
        item.Time = Date.Now
        ' Every change rewrites the whole results file, so the state is saved at once at the cost
        ' of one write per change.
        SaveProjectStatuses()
    End Sub

    ' Merges the statuses of this run into the saved results of all
    ' projects and writes the complete results file.
    Private Sub SaveProjectStatuses()
        ' Projects outside this run keep their saved entries, and the entries of this run replace
        ' theirs by path. If LoadAll returns Nothing, the merge starts from an empty
        ' case-insensitive dictionary.
        Dim statuses As Dictionary(Of String, ProjectRunStatus) = ProjectRunStatus.LoadAll()
        If statuses Is Nothing Then statuses =
                New Dictionary(Of String, ProjectRunStatus)(StringComparer.OrdinalIgnoreCase)
        For Each status As ProjectRunStatus In m_ProjectStatuses
            statuses(status.ProjectFile) = status
        Next
        ProjectRunStatus.SaveAll(statuses.Values)
    End Sub

    ' Reports steps within one project, e.g. the files of a ZIP copy.
    Private Sub SetProgressSteps(stepsDone As Integer, stepsTotal As Integer)
        ' Unforced: within 700 ms of the last save only memory is updated, and the values are
        ' written with the next save.
        If m_Progress Is Nothing Then Return
        m_Progress.SubDone = stepsDone
        m_Progress.SubTotal = stepsTotal
        PublishProgress(False)
    End Sub

    ' Reports the finished projects and the results known so far.
    Private Sub UpdateProgressCounts(done As Integer, succeeded As Integer, notBackedUp As Integer)
        ' Also unforced. It clears the step counters because they belonged to the project that
        ' just finished.
        If m_Progress Is Nothing Then Return
        m_Progress.Done = done
        m_Progress.Succeeded = succeeded
        m_Progress.NotBackedUp = notBackedUp
        m_Progress.SubDone = 0
        m_Progress.SubTotal = 0
        PublishProgress(False)
    End Sub

    ' Marks the completed run with the correct final state.
    Private Sub FinishProgress(succeeded As Integer, notBackedUp As Integer, resultText As String)
        ' Done is set to Total, so the run shows as complete even when projects were skipped or
        ' deferred. Save is called directly rather than through PublishProgress, so the throttle
        ' never drops the final state.
        If m_Progress Is Nothing Then Return
        m_Progress.Running = False
        m_Progress.FinishedAt = Date.Now
        m_Progress.Done = m_Progress.Total
        m_Progress.Succeeded = succeeded
        m_Progress.NotBackedUp = notBackedUp
        m_Progress.CurrentProject = String.Empty
        m_Progress.Phase = String.Empty
        m_Progress.SubDone = 0
        m_Progress.SubTotal = 0
        m_Progress.Result = resultText
        m_Progress.UpdatedAt = Date.Now
        m_Progress.Save(10)
    End Sub

    ' Saves the progress of the running run. Unforced writes closer than
    ' 700 ms apart are skipped to keep the I/O low.
    Private Sub PublishProgress(force As Boolean)
        If m_Progress Is Nothing Then Return
        ' For example, an unforced call 400 ms after the last write returns without saving.
        If Not force AndAlso (Date.Now - m_LastProgressWrite).TotalMilliseconds < 700 Then Return
        m_LastProgressWrite = Date.Now
        m_Progress.UpdatedAt = Date.Now
        m_Progress.Save(If(force, 3, 0))
    End Sub

    ' Exclusive lock file of the single active backup run. A second run
    ' gets Nothing and does not start.
    Private Function AcquireRunLock() As FileStream
        ' FileShare.None makes the open fail with an IOException while another run holds the file
        ' open, and that case gives Nothing. Other exceptions, such as a denied access, reach the
        ' caller's Catch.
        Try
            Directory.CreateDirectory(BackupSettings.GetDataFolder())
            Return New FileStream(BackupSettings.GetRunLockFile(),
                FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the full path of the trimmed text. If GetFullPath rejects the text, the trimmed text
    ''' is returned, so comparisons still work on the raw value. Null or blank text gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function NormalizePath(pathText As String) As String
        Try
            If String.IsNullOrWhiteSpace(pathText) Then Return String.Empty
            Return Path.GetFullPath(pathText.Trim())
        Catch
            Return pathText.Trim()
        End Try
    End Function

    Private Function IsCancelled() As Boolean
        ' WaitOne(0) tests the signal without blocking.
        Return m_Cancel IsNot Nothing AndAlso m_Cancel.WaitOne(0)
    End Function

    ''' <summary>
    ''' Returns True only when the cancel handle is signalled within the time. Without a handle it
    ''' sleeps the full time and returns False.
    ''' </summary>
    Private Function WaitOrCancel(seconds As Integer) As Boolean
        If m_Cancel Is Nothing Then
            System.Threading.Thread.Sleep(System.TimeSpan.FromSeconds(seconds))
            Return False
        End If
        Return m_Cancel.WaitOne(System.TimeSpan.FromSeconds(seconds))
    End Function

    ' Checks whether a user is working in the project. The project database
    ' folder <project name>.edb holds the project data (*.eod), the system
    ' databases (*.eox) and lock files (*.lck). An EPLAN session that has
    ' the project open holds these files open, so a successful exclusive
    ' open of all database files shows that nobody has the project open.
    Public Shared Function CheckProject(projectFile As String) As ProjectCheckResult
        Dim result As New ProjectCheckResult() With {.ProjectFile = If(projectFile, String.Empty)}
        Try
            ' A missing project file, or one this account cannot see, is NotFound; RunAll counts
            ' it as failed and does not retry it.
            If String.IsNullOrWhiteSpace(projectFile) OrElse Not File.Exists(projectFile) Then
                result.State = ProjectState.NotFound
                result.Message = "Project file not found (or no access for this account): " & projectFile
                Return result
            End If

            result.EdbFolder = ResolveEdbFolder(projectFile)
            Dim packed As Boolean = IsPackedProject(projectFile)
            ' A packed project may lack an .edb folder; only unpacked projects require one.
            If Not Directory.Exists(result.EdbFolder) AndAlso Not packed Then
                result.State = ProjectState.NotFound
                result.Message = "Project database folder not found: " & result.EdbFolder
                Return result
            End If

            Dim files As List(Of String)
            If packed Then
                ' A packed project is checked by its own file and, if
                ' present, all files of its .edb folder.
                files = New List(Of String)({projectFile})
                ' For a packed project every file of the .edb folder is probed, whatever its
                ' extension.
                If Directory.Exists(result.EdbFolder) Then files.AddRange(Directory.GetFiles(result.EdbFolder))
                ' The message stays even when the result ends up Free, and Describe then appends
                ' it to the free text.
                result.Message = "(" & GetProjectTypeName(projectFile) & ": cannot be opened in EPLAN, backed up as ZIP copy)"
            Else
                files = Directory.GetFiles(result.EdbFolder).
                    Where(Function(file As String) DatabaseExtensions.Contains(
                        Path.GetExtension(file), StringComparer.OrdinalIgnoreCase)).ToList()
            End If
            result.CheckedFiles = files.Count
            ' Having no files to probe cannot show that the project is free, so the result is
            ' Unknown and RunAll retries it. A packed project always has at least its own file.
            If files.Count = 0 Then
                result.State = ProjectState.Unknown
                result.Message = "no EPLAN database files (*.eod, *.eox, *.lck) found in " & result.EdbFolder
                Return result
            End If

            Dim problems As New List(Of String)
            For Each file As String In files
                Dim problem As String = String.Empty
                ' The result codes are those of ProbeFile. A file that opens exclusively (0) adds
                ' nothing.
                Select Case ProbeFile(file, problem)
                    Case 1
                        result.LockedFiles.Add(Path.GetFileName(file))
                    Case 2
                        problems.Add(Path.GetFileName(file) & ": " & problem)
                End Select
            Next

            ' Any locked file makes the project InUse, even if other files failed. Errors alone
            ' give Unknown, with up to three of them in the message.
            If result.LockedFiles.Count > 0 Then
                result.State = ProjectState.InUse
            ElseIf problems.Count > 0 Then
                result.State = ProjectState.Unknown
                result.Message = String.Join("; ", problems.Take(3))
            Else
                result.State = ProjectState.Free
            End If
        Catch ex As Exception
            result.State = ProjectState.Unknown
            result.Message = ex.Message
        End Try
        Return result
    End Function

    ' Read without any sharing: succeeds only when no other process has
    ' the file open.
    Private Shared Function ProbeFile(filePath As String, ByRef problem As String) As Integer
        ' 0 = free, 1 = exclusively locked, 2 = other error
        Try
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.None)
            End Using
            Return 0
        Catch ex As IOException
            If IsSharingViolation(ex) Then Return 1
            problem = ex.Message
            Return 2
        Catch ex As Exception
            problem = ex.Message
            Return 2
        End Try
    End Function

    Private Shared Function IsSharingViolation(ex As IOException) As Boolean
        ' ERROR_SHARING_VIOLATION / ERROR_LOCK_VIOLATION
        Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.
            GetHRForException(ex) And &HFFFF
        ' The low 16 bits of the HRESULT hold the Win32 error code, and 32 and 33 are the two
        ' violations named above.
        Return errorCode = 32 OrElse errorCode = 33
    End Function

    ' The project database folder normally is named like the project file.
    ' A small project file may instead name the database folder in its
    ' first line (<name>.edb, absolute or relative to the project folder).
    ' Without such a line, <project name>.edb applies.
    Public Shared Function ResolveEdbFolder(projectFile As String) As String
        Dim projectFolder As String = Path.GetDirectoryName(projectFile)
        Dim defaultEdbFolder As String =
            Path.Combine(projectFolder, Path.GetFileNameWithoutExtension(projectFile) & ".edb")
        Try
            ' Only a project file smaller than 4 KB is read as a pointer.
            If New FileInfo(projectFile).Length < 4096L Then
                Using stream As New FileStream(projectFile, FileMode.Open, FileAccess.Read,
                        FileShare.ReadWrite Or FileShare.Delete),
                      reader As New StreamReader(stream)
                    Dim line As String = reader.ReadLine()
                    If line IsNot Nothing Then
                        line = line.Trim()
                        If line.EndsWith(".edb", StringComparison.OrdinalIgnoreCase) AndAlso
                                line.IndexOfAny(Path.GetInvalidPathChars()) < 0 Then
                            Dim customEdbFolder As String =
                                If(Path.IsPathRooted(line), line, Path.Combine(projectFolder, line))
                            If Directory.Exists(customEdbFolder) Then Return customEdbFolder
                        End If
                    End If
                End Using
            End If
        Catch
        End Try
        Return defaultEdbFolder
    End Function

#End Region

#Region "Backup methods"

    ''' <summary>
    ''' Without fixed names the timestamped archive goes straight into the backup folder. With fixed
    ''' names it is first produced in a uniquely named staging subfolder. There it must be the only
    ''' file and have a .zip or .zw1 extension before it is published as &lt;project
    ''' name&gt;&lt;extension&gt;; only then is the previous backup replaced. The staging folder is
    ''' removed in every case, and an exception gives Failed with an empty archive path.
    ''' </summary>
    Private Function BackupProject(projectFile As String, ByRef archiveFile As String) As BackupOutcome
        If Not m_Settings.SameFileName Then Return BackupProjectCore(projectFile, GetBackupFolder(m_Settings, projectFile), archiveFile)

        Dim targetFolder As String = GetBackupFolder(m_Settings, projectFile)
        Dim stagingFolder As String = Path.Combine(targetFolder, ".zenvinor-" & Guid.NewGuid().ToString("N"))
        Try
            Dim outcome As BackupOutcome = BackupProjectCore(projectFile, stagingFolder, archiveFile)
            If outcome <> BackupOutcome.Success Then Return outcome
            If Directory.GetFiles(stagingFolder).Length <> 1 Then Throw New InvalidDataException("Fixed filename requires one complete archive; EPLAN produced multiple files. The previous backup was not replaced.")
            Dim extension As String = Path.GetExtension(archiveFile)
            If Not extension.Equals(".zip", StringComparison.OrdinalIgnoreCase) AndAlso
               Not extension.Equals(".zw1", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Unexpected archive extension for fixed filename: " & archiveFile)
            End If

            Dim finalFile As String = Path.Combine(targetFolder, GetProjectName(projectFile) & extension)
            PublishArchive(archiveFile, finalFile)
            archiveFile = finalFile
            Log(GetProjectName(projectFile) & ": fixed backup published: " & finalFile & " (previous backup replaced only after successful validation).")
            Return BackupOutcome.Success
        Catch ex As Exception
            Log(GetProjectName(projectFile) & ": ERROR publishing fixed backup: " & ex.ToString())
            archiveFile = String.Empty : Return BackupOutcome.Failed
        Finally
            Try
                If Directory.Exists(stagingFolder) Then Directory.Delete(stagingFolder, True)
            Catch ex As Exception
                Log("WARNING: backup staging cleanup failed: " & stagingFolder & " - " & ex.ToString())
            End Try
        End Try
    End Function

    ' Moves a finished archive to its fixed name. An empty archive never
    ' replaces the previous backup.
    Public Shared Sub PublishArchive(source As String, destination As String)
        ' A zero-length source throws before the destination is touched. If a previous backup
        ' exists, File.Replace puts the new archive in its place; otherwise the archive is moved.
        If New FileInfo(source).Length = 0 Then Throw New InvalidDataException("Cannot publish an empty backup: " & source)
        If File.Exists(destination) Then
            File.Replace(source, destination, Nothing)
        Else
            File.Move(source, destination)
        End If
    End Sub

    ''' <summary>
    ''' Packed projects and the ZipOnly method go straight to the ZIP copy; otherwise EPLAN is tried
    ''' first. With EplanOnly the EPLAN outcome is returned as is. With the fallback method a failed
    ''' EPLAN backup leads to the ZIP copy only after a new check finds the project free. Retention
    ''' runs only after a successful archive.
    ''' </summary>
    Private Function BackupProjectCore(projectFile As String, backupFolder As String, ByRef archiveFile As String) As BackupOutcome
        archiveFile = String.Empty
        Dim projectName As String = GetProjectName(projectFile)
        Try
            Directory.CreateDirectory(backupFolder)

            Dim outcome As BackupOutcome = BackupOutcome.Failed
            If IsPackedProject(projectFile) Then
                Log(String.Format("{0}: {1} ({2}): EPLAN cannot open it, so it is backed up as ZIP copy whatever the backup method.",
                    projectName, GetProjectTypeName(projectFile), Path.GetExtension(projectFile)))
            ElseIf m_Settings.BackupMethod <> BackupMethodKind.ZipOnly Then
                outcome = BackupWithEplan(projectFile, backupFolder, archiveFile)
                If outcome = BackupOutcome.Success OrElse m_Settings.BackupMethod = BackupMethodKind.EplanOnly Then
                    If outcome = BackupOutcome.Success Then ApplyRetention(backupFolder, projectName)
                    Return outcome
                End If
                Log(projectName & ": EPLAN backup did not succeed; falling back to the ZIP copy.")
                ' EPLAN may have failed because a user opened the project in the meantime. A fresh
                ' check then decides between ProjectBusy, which stays pending, and Failed for
                ' Unknown or NotFound.
                Dim check As ProjectCheckResult = CheckProject(projectFile)
                If check.State <> ProjectState.Free Then
                    Log(projectName & ": " & check.Describe())
                    Return If(check.State = ProjectState.InUse, BackupOutcome.ProjectBusy, BackupOutcome.Failed)
                End If
            End If

            outcome = BackupAsZip(projectFile, backupFolder, archiveFile)
            If outcome = BackupOutcome.Success Then ApplyRetention(backupFolder, projectName)
            Return outcome
        Catch ex As Exception
            Log(projectName & ": ERROR during backup to " & backupFolder & ": " & ex.ToString())
            Return BackupOutcome.Failed
        End Try
    End Function

    ''' <summary>
    ''' The timestamp has one-second resolution. While any file already starts with the name, the
    ''' method sleeps just over a second and takes a new stamp. For example, if project_&lt;stamp of
    ''' 12:00:00&gt;.zip exists, the next backup in that second becomes the 12:00:01 name.
    ''' </summary>
    Private Shared Function CreateArchiveBase(backupFolder As String, projectName As String) As String
        Dim archiveBase As String = projectName & "_" & Date.Now.ToString("yyyyMMdd-HHmmss")
        While Directory.GetFiles(backupFolder, archiveBase & ".*").Length > 0
            System.Threading.Thread.Sleep(1100)
            archiveBase = projectName & "_" & Date.Now.ToString("yyyyMMdd-HHmmss")
        End While
        Return archiveBase
    End Function

    ' Creates the backup with the EPLAN command line: EPLAN writes the
    ' archive <archive base>.zw1 into the backup folder and closes itself.
    ' The process is ended on cancellation or after the configured timeout.
    Private Function BackupWithEplan(projectFile As String, backupFolder As String, ByRef archiveFile As String) As BackupOutcome
        Dim projectName As String = GetProjectName(projectFile)

        Dim eplanExe As String = SelectEplanExecutable(projectFile)
        If String.IsNullOrEmpty(eplanExe) Then Return BackupOutcome.Failed

        Dim archiveBase As String = CreateArchiveBase(backupFolder, projectName)

        ' Snapshot of the folder before EPLAN runs. WaitForArchive and DeleteNewFiles consider
        ' only files that are not in this set.
        Dim existingFiles As New HashSet(Of String)(Directory.GetFiles(backupFolder), StringComparer.OrdinalIgnoreCase)

        ' A drive root ("D:") gets "\." appended so that the destination
        ' path stays a valid folder path.
        Dim destinationRoot As String = backupFolder.TrimEnd("\"c)
        If destinationRoot.EndsWith(":", StringComparison.Ordinal) Then destinationRoot &= "\."

        ' The project path, destination and archive name are quoted so that spaces survive. The
        ' requested archive name starts with archiveBase, which WaitForArchive prefers.
        Dim arguments As String =
            $"/Variant:""{m_Settings.EplanVariant}"" /Auto /Quiet /NoSplash /NoLoadWorkspace /NoLicenseDialog backup /TYPE:PROJECT /PROJECTNAME:""{projectFile}"" /DESTINATIONPATH:""{destinationRoot}"" /ARCHIVENAME:""{archiveBase}.zw1"" /BACKUPMETHOD:BACKUP /INCLEXTDOCS:{(If(m_Settings.IncludeExternalDocuments, "1", "0"))} /INCLIMAGES:{(If(m_Settings.IncludeImages, "1", "0"))}"
        Log(projectName & ": starting EPLAN backup: """ & eplanExe & """ " & arguments)
        SetProgressPhase(projectFile,
            String.Format("EPLAN backup (time-out {0} min)", m_Settings.EplanTimeoutMinutes))

        Dim start As Date = Date.Now
        Dim startInfo As New ProcessStartInfo(eplanExe, arguments) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .WorkingDirectory = Path.GetDirectoryName(eplanExe)}
        Using backupProcess As Process = Process.Start(startInfo)
            Dim deadlineAt As Date = start.AddMinutes(m_Settings.EplanTimeoutMinutes)
            ' Polls every 5 seconds, so a cancellation or the timeout is acted on within about 5
            ' seconds.
            While Not backupProcess.WaitForExit(5000)
                ' Keeps the published progress current while EPLAN runs.
                PublishProgress(False)
                If IsCancelled() OrElse Date.Now > deadlineAt Then
                    Log(String.Format("{0}: EPLAN did not finish ({1}); the EPLAN process is ended.", projectName,
                        If(IsCancelled(), "service stopping",
                            "timeout after " & m_Settings.EplanTimeoutMinutes.ToString() & " minutes")))
                    Try
                        backupProcess.Kill()
                        backupProcess.WaitForExit(30000)
                    Catch ex As Exception
                        Log(projectName & ": WARNING: EPLAN could not be ended: " & ex.Message)
                    End Try
                    ' Removes whatever EPLAN wrote before it was ended, so that no partial archive
                    ' remains.
                    DeleteNewFiles(backupFolder, existingFiles)
                    Return BackupOutcome.Failed
                End If
            End While
            ' The exit code is only logged; success is decided by the archive found afterwards.
            Log(String.Format("{0}: EPLAN exited with code {1} after {2:0.0} minutes.",
                projectName, backupProcess.ExitCode, (Date.Now - start).TotalMinutes))
        End Using

        ' The archive may still be written after the process has ended, so
        ' it is only accepted after two identical size checks.
        Dim archiveFound As String = WaitForArchive(backupFolder, existingFiles, archiveBase)
        If String.IsNullOrEmpty(archiveFound) Then
            Log(String.Format("{0}: ERROR: EPLAN created no backup file in {1} (requested {2}). Typical causes: no EPLAN license for this account/session, wrong variant '{3}', or EPLAN user settings missing for this account.", projectName, backupFolder, archiveBase & ".zw1", m_Settings.EplanVariant))
            Return BackupOutcome.Failed
        End If
        archiveFile = archiveFound
        Log(String.Format("{0}: EPLAN backup file: {1} ({2:N0} KB).", projectName, archiveFound, New FileInfo(archiveFound).Length / 1024.0))
        Return BackupOutcome.Success
    End Function

    ' Selects the EPLAN program for the project: either the fixed
    ' EPLAN.exe of the settings or the installation matching the project
    ' version, as far as the license allows it.
    Private Function SelectEplanExecutable(projectFile As String) As String
        Dim projectName As String = GetProjectName(projectFile)
        Dim projectVersion As String = EplanVersions.ReadProjectVersion(projectFile)

        If m_Settings.EplanSelection = EplanSelectionKind.Fixed Then
            If m_Settings.EplanExecutable.Length > 0 AndAlso File.Exists(m_Settings.EplanExecutable) Then
                Log(String.Format("{0}: project version {1}; fixed EPLAN: {2}",
                    projectName, If(projectVersion.Length > 0, projectVersion, "unknown"), m_Settings.EplanExecutable))
                Return m_Settings.EplanExecutable
            End If
            Log(projectName & ": ERROR: the fixed EPLAN.exe does not exist: " & m_Settings.EplanExecutable)
            Return String.Empty
        End If

        If m_Installations Is Nothing Then
            m_Installations = EplanVersions.FindInstallations(m_Settings.EplanVariant)
            Log("EPLAN installations: " &
                If(m_Installations.Count <> 0,
                   String.Join("; ", m_Installations.Select(Function(found As EplanInstallation) found.ToString())),
                   "none found under Program Files\EPLAN"))
        End If

        Dim selectionDetail As String = String.Empty
        Dim installation As EplanInstallation =
            EplanVersions.SelectForProject(projectVersion, m_Installations, selectionDetail)
        If installation Is Nothing Then
            Log(String.Format("{0}: project version {1}: no EPLAN backup - {2}.",
                projectName, If(projectVersion.Length > 0, projectVersion, "unknown"), selectionDetail))
            Return String.Empty
        End If

        ' Without a license object the limit is 2 versions.
        Dim maxVersions As Integer = If(m_License Is Nothing, 2, m_License.MaxEplanVersions)
        Dim allowed As List(Of EplanInstallation) = LicenseService.GetAllowedInstallations(m_Installations, maxVersions)
        If Not allowed.Contains(installation) Then
            Log(String.Format("{0}: project version {1}: no EPLAN backup - NOT LICENSED: EPLAN {2} is not one of the {3} EPLAN version(s) the license allows ({4}).",
                projectName, projectVersion, installation.VersionText, maxVersions,
                String.Join(", ", allowed.Select(Function(found As EplanInstallation) found.VersionText))))
            Return String.Empty
        End If

        Log(String.Format("{0}: project version {1} -> EPLAN {2} ({3}): {4}",
            projectName, projectVersion, installation.VersionText, selectionDetail, installation.Executable))
        Return installation.Executable
    End Function

    ' Waits for the archive EPLAN writes into the backup folder. A new file
    ' with the requested archive name is preferred, otherwise the newest
    ' new file is taken.
    Private Function WaitForArchive(backupFolder As String,
            existingFiles As HashSet(Of String), archiveBase As String) As String
        Dim deadline As Date = Date.Now.AddSeconds(ArchiveWaitSeconds)
        Dim lastFile As String = String.Empty
        Dim lastSize As Long = -1

        Do
            Dim archives As List(Of FileInfo) =
                (From path As String In Directory.GetFiles(backupFolder)
                 Where Not existingFiles.Contains(path)
                 Let info As FileInfo = New FileInfo(path)
                 Where info.Length > 0 AndAlso
                       Not info.Name.EndsWith(".partial", StringComparison.OrdinalIgnoreCase)
                 Select info).ToList()

            Dim archive As FileInfo =
                archives.Where(Function(info As FileInfo) info.Name.StartsWith(archiveBase, StringComparison.OrdinalIgnoreCase)).
                    OrderByDescending(Function(info As FileInfo) info.LastWriteTime).FirstOrDefault()
            If archive Is Nothing Then
                archive = archives.OrderByDescending(Function(info As FileInfo) info.LastWriteTime).FirstOrDefault()
            End If
            If archive IsNot Nothing Then
                If String.Equals(archive.FullName, lastFile, StringComparison.OrdinalIgnoreCase) AndAlso archive.Length = lastSize Then
                    Return archive.FullName
                End If
                lastFile = archive.FullName
                lastSize = archive.Length
            ElseIf Date.Now > deadline.AddSeconds(-ArchiveWaitSeconds + 10) Then
                ' No new file at all after 10 seconds: EPLAN wrote nothing.
                Exit Do
            End If
        Loop While Date.Now <= deadline AndAlso Not WaitOrCancel(2)

        Return String.Empty
    End Function

    ' Removes the files EPLAN left in the backup folder after cancellation
    ' or timeout, so that no incomplete archive remains.
    Private Sub DeleteNewFiles(backupFolder As String, existingFiles As HashSet(Of String))
        Try
            For Each path As String In Directory.GetFiles(backupFolder).
                    Where(Function(file As String) Not existingFiles.Contains(file))
                File.Delete(path) : Log("Incomplete file removed: " & path)
            Next
        Catch ex As Exception
            Log("WARNING: incomplete files could not be removed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ZIP archive, whose date is contained in its file name. It contains the
    ''' project file at the top level and the project database folder below
    ''' it. Every file is read with a share mode that fails while a user
    ''' writes to it, so an open project is not backed up in an incomplete state.
    ''' </summary>
    Private Function BackupAsZip(projectFile As String, backupFolder As String, ByRef archiveFile As String) As BackupOutcome
        Dim projectName As String = GetProjectName(projectFile)
        Dim edbFolder As String = ResolveEdbFolder(projectFile)

        Dim archiveBase As String = CreateArchiveBase(backupFolder, projectName)

        Dim targetFile As String = Path.Combine(backupFolder, archiveBase & ".zip")
        ' The archive is written under <name>.zip.partial and renamed only after validation, so a
        ' finished .zip is always complete. The retention pattern does not match the .partial
        ' name.
        Dim partialFile As String = targetFile & ".partial"
        Dim start As Date = Date.Now
        Dim entries As Integer = 0

        Dim includeEdb As Boolean = Directory.Exists(edbFolder)
        Log(projectName & ": starting ZIP copy of " & projectFile & If(includeEdb, " and " & edbFolder, " (no .edb folder)") & " to " & targetFile)
        SetProgressPhase(projectFile, "ZIP copy")

        Try
            ' Takes every file of the .edb folder and its subfolders, not only the database
            ' extensions.
            Dim files() As String = If(includeEdb,
                Directory.GetFiles(edbFolder, "*", SearchOption.AllDirectories), New String() {})
            ' Entry names are relative: the project file sits at the root and the database folder
            ' as <folder name>/..., with the forward slashes that ZIP uses.
            Dim edbFolderName As String = Path.GetFileName(edbFolder.TrimEnd("\"c))

            Using archiveStream As New FileStream(partialFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None),
                  archive As New ZipArchive(archiveStream, ZipArchiveMode.Create)

                AddFileToZip(archive, projectFile, Path.GetFileName(projectFile))
                entries += 1

                For Each file As String In files
                    ' The exception lands in the general Catch, which removes the partial file and
                    ' returns Failed.
                    If IsCancelled() Then
                        Throw New OperationCanceledException("The service is stopping.")
                    End If
                    ' For example, with the .edb folder C:\P\a.edb, the file C:\P\a.edb\sub\x.eod
                    ' gives sub\x.eod and the entry a.edb/sub/x.eod.
                    Dim relativePath As String = file.Substring(edbFolder.TrimEnd("\"c).Length).TrimStart("\"c)
                    AddFileToZip(archive, file, edbFolderName & "/" & relativePath.Replace("\"c, "/"c))
                    entries += 1
                    ' Reports the progress continuously so that the progress
                    ' bar moves even for large project databases.
                    SetProgressSteps(entries, files.Length + 1)
                Next
            End Using

            ' The archive is only valid when all files have been written.
            ' On any error the .partial file is removed and the project is
            ' never flagged as backed up.
            Using validation As ZipArchive = ZipFile.OpenRead(partialFile)
                ' Reopens the closed archive and compares the entry count with the files added, so
                ' a truncated archive is not renamed to .zip.
                If validation.Entries.Count <> entries Then
                    Throw New InvalidDataException(
                        String.Format("ZIP check failed: {0} entries instead of {1}.",
                            validation.Entries.Count, entries))
                End If
            End Using
            ' Happens only after the validation reader is disposed, so the file is no longer open
            ' when it is moved.
            File.Move(partialFile, targetFile)
            archiveFile = targetFile

            Log(String.Format("{0}: ZIP backup file: {1} ({2} files, {3:N0} KB, {4:0.0} minutes).",
                projectName, targetFile, entries, New FileInfo(targetFile).Length / 1024.0,
                (Date.Now - start).TotalMinutes))
            Return BackupOutcome.Success
        Catch ex As IOException When IsSharingViolation(ex)
            ' A sharing violation is not a ZIP error: a project file was
            ' opened during the backup copy. The backup is retried in the
            ' next round.
            Log(projectName & ": ZIP copy stopped: a file is in use (" & ex.Message & ").")
            ' A sharing violation raised by any file, including the project file, gives
            ' ProjectBusy instead of Failed.
            DeletePartial(partialFile)
            Return BackupOutcome.ProjectBusy
        Catch ex As Exception
            Log(projectName & ": ERROR during ZIP copy: " & ex.ToString())
            DeletePartial(partialFile)
            Return BackupOutcome.Failed
        End Try
    End Function

    ''' <summary>
    ''' FileShare.Read admits other readers but fails with a sharing violation while anyone holds
    ''' the file with write access; BackupAsZip maps that case to ProjectBusy. The entry keeps the
    ''' source file's last write time.
    ''' </summary>
    Private Shared Sub AddFileToZip(archive As ZipArchive, sourceFile As String, entryName As String)
        Using source As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim entry As ZipArchiveEntry = archive.CreateEntry(entryName, CompressionLevel.Optimal)
            entry.LastWriteTime = File.GetLastWriteTime(sourceFile)
            Using target As Stream = entry.Open()
                source.CopyTo(target)
            End Using
        End Using
    End Sub

    Private Sub DeletePartial(partialFile As String)
        Try
            If File.Exists(partialFile) Then File.Delete(partialFile)
        Catch ex As Exception
            Log("WARNING: incomplete ZIP could not be removed: " & partialFile & " - " & ex.Message)
        End Try
    End Sub

    ' Simple rotation: only archives matching the project's timestamped
    ' backup name are considered, other files in the backup folder are
    ' never touched. Runs after a successful backup only.
    Private Sub ApplyRetention(backupFolder As String, projectName As String)
        ' Fixed names produce no timestamped archives to rotate, and a KeepBackups value of 0 or
        ' less keeps all of them.
        If m_Settings.SameFileName OrElse m_Settings.KeepBackups <= 0 Then Return
        Try
            Dim pattern As Regex = GetBackupPattern(projectName)
            ' Timestamped names sort newest first by name. With KeepBackups 3 and five matches,
            ' the two oldest are deleted; .zw1 and .zip archives count together.
            Dim backups As List(Of FileInfo) =
                (New DirectoryInfo(backupFolder).GetFiles().
                    Where(Function(info As FileInfo) pattern.IsMatch(info.Name))).
                    OrderByDescending(Function(info As FileInfo) info.Name, StringComparer.OrdinalIgnoreCase).ToList()
            For Each backup As FileInfo In backups.Skip(m_Settings.KeepBackups)
                ' A failed delete is logged and the loop goes on with the next old backup.
                Try
                    backup.Delete()
                    Log(projectName & ": old backup removed (keep " & m_Settings.KeepBackups.ToString() & "): " & backup.FullName)
                Catch ex As Exception
                    Log(projectName & ": WARNING: old backup could not be removed: " & backup.FullName & " - " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            Log(projectName & ": WARNING: cleanup of old backups failed: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Backup folder and restore"

    ' Name used for the backup files and subfolders: the file name without
    ' extension, for project types other than .elk with the extension
    ' appended, so that projects of different types with the same name do
    ' not share their backups.
    Public Shared Function GetProjectName(projectFile As String) As String
        Dim name As String = Path.GetFileNameWithoutExtension(If(projectFile, String.Empty))
        Dim extension As String = Path.GetExtension(If(projectFile, String.Empty))
        If extension.Length < 2 OrElse String.Equals(extension, ".elk", StringComparison.OrdinalIgnoreCase) Then Return name
        Return name & "_" & extension.Substring(1).ToLowerInvariant()
    End Function

    ' Name shown to the user: without extension for a regular .elk
    ' project, with extension for all other project types.
    Public Shared Function GetDisplayName(projectFile As String) As String
        If String.Equals(Path.GetExtension(If(projectFile, String.Empty)),
                ".elk", StringComparison.OrdinalIgnoreCase) Then
            Return Path.GetFileNameWithoutExtension(projectFile)
        End If
        Return Path.GetFileName(If(projectFile, String.Empty))
    End Function

    ''' <summary>
    ''' With per-project subfolders the folder is named by GetProjectName, so .elk and .ela projects
    ''' of the same name get separate folders.
    ''' </summary>
    Public Shared Function GetBackupFolder(settings As BackupSettings, projectFile As String) As String
        If settings.SubfolderPerProject Then
            Return Path.Combine(settings.DestinationFolder, GetProjectName(projectFile))
        Else
            Return settings.DestinationFolder
        End If
    End Function

    ' Timestamped backup file of a project: <name>_yyyyMMdd-HHmmss.zw1 or .zip.
    Private Shared Function GetBackupPattern(projectName As String) As Regex
        Return New Regex("^" & Regex.Escape(projectName) & "_\d{8}-\d{6}\.(zw\d+|zip)$",
            RegexOptions.IgnoreCase)
    End Function

    ' Finds the newest backup file of a project, timestamped or with a
    ' fixed file name.
    Public Shared Function FindLatestBackup(settings As BackupSettings, projectFile As String) As FileInfo
        Try
            Dim backupFolder As String = GetBackupFolder(settings, projectFile)
            If String.IsNullOrWhiteSpace(settings.DestinationFolder) OrElse Not Directory.Exists(backupFolder) Then Return Nothing
            Dim backupsPattern As Regex = GetBackupPattern(GetProjectName(projectFile))
            Dim projectName As String = GetProjectName(projectFile)
            Return (New DirectoryInfo(backupFolder).
                        GetFiles().Where(Function(info As FileInfo)
                                             Return backupsPattern.IsMatch(info.Name) OrElse
                                                 info.Name.Equals(projectName & ".zip", StringComparison.OrdinalIgnoreCase) OrElse
                                                 info.Name.Equals(projectName & ".zw1", StringComparison.OrdinalIgnoreCase)
                                         End Function).
                        OrderByDescending(Function(info As FileInfo) info.LastWriteTimeUtc)).FirstOrDefault()
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region "Mail and report content"

    Private Const MailAttempts As Integer = 3
    Private Const MailRetrySeconds As Integer = 60
    Private Const MaxMailMessages As Integer = 15

    ''' <summary>
    ''' Does nothing when mail is off, or when everything succeeded and MailOnSuccess is off.
    ''' Otherwise it makes up to three attempts 60 seconds apart, and a cancellation during a wait
    ''' abandons the mail. Every failure is only logged, so RunAll's result is unaffected.
    ''' </summary>
    Private Sub SendReportMail(allSucceeded As Boolean, succeeded As Integer, failures As Integer)
        If Not m_Settings.MailEnabled Then Return

        If allSucceeded AndAlso Not m_Settings.MailOnSuccess Then
            Log("Report mail skipped: everything succeeded and 'also when all OK' is off.")
            Return
        End If

        ' A failing report mail is logged and never fails the backup run.
        Try
            If GetMailProblem(m_Settings).Length > 0 Then
                Log("WARNING: report mail not sent: " & GetMailProblem(m_Settings) & ".")
                Return
            End If

            Dim run As ReportMail.RunReport = BuildRunReport(allSucceeded)
            Dim subject As String = ReportMail.BuildSubject(run)
            Dim htmlBody As String = ReportMail.BuildHtml(run)
            Dim textBody As String = ReportMail.BuildPlainText(run)
            Dim logText As String
            Dim logName As String = If(m_LogFile.Length > 0, Path.GetFileName(m_LogFile),
                "Backup_" & Date.Now.ToString("yyyyMMdd-HHmmss") & ".log")
            ' Takes a snapshot of the log so far; the lines logged while sending are not in the
            ' attachment.
            SyncLock m_LogSync
                logText = m_LogText.ToString()
            End SyncLock

            ' Temporary mail server problems are retried a few times.
            For attempt As Integer = 1 To MailAttempts
                Try
                    SendMail(m_Settings, subject, textBody, AddressOf Log, htmlBody, logName, logText)
                    Log("Report mail sent." & If(attempt > 1, " (attempt " & attempt.ToString() & ")", String.Empty))
                    Return
                Catch ex As Exception
                    Log(String.Format("WARNING: report mail could not be sent (attempt {0} of {1}): {2}", attempt, MailAttempts, DescribeMailFailure(ex)))
                    If attempt = MailAttempts Then Log("Mail error details: " & ex.ToString())
                End Try
                If attempt < MailAttempts Then
                    Log(String.Format("Next mail attempt in {0} seconds.", MailRetrySeconds))
                    If WaitOrCancel(MailRetrySeconds) Then
                        Log("WARNING: report mail not sent: the service is stopping.") : Return
                    End If
                End If
            Next
        Catch ex As Exception
            Log("WARNING: report mail could not be sent: " & ex.ToString())
        End Try
    End Sub

    ' Report data of the run: one row per finished project with its latest
    ' error line from the log, and the remaining errors and warnings of the
    ' log that belong to no project row.
    Private Function BuildRunReport(allSucceeded As Boolean) As ReportMail.RunReport
        Dim logLines As List(Of String)
        SyncLock m_LogSync
            ' Strips the timestamps, so the project prefix and the ERROR or WARNING markers stand
            ' at the start of each line.
            logLines = (From rawLine As String In m_LogText.ToString().
                        Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                       Select StripLogTime(rawLine)).ToList()
        End SyncLock
        Dim run As New ReportMail.RunReport() With {
            .AllSucceeded = allSucceeded,
            .Computer = Environment.MachineName,
            .Account = Environment.UserDomainName & "\" & Environment.UserName,
            .Mode = m_Mode,
            .ProgramVersion = GetType(BackupEngine).Assembly.GetName().Version.ToString(),
            .Destination = m_Settings.DestinationFolder,
            .MethodText = DescribeMethod(m_Settings.BackupMethod),
            .LicenseText = If(m_License Is Nothing, String.Empty, m_License.Describe()),
            .LogFile = m_LogFile,
            .StartedAt = If(m_Progress Is Nothing, Date.Now, m_Progress.StartedAt),
            .FinishedAt = Date.Now}

        Dim prefixes As New List(Of String)
        ' Deferred projects get no row; they are reported by a later run.
        For Each status As ProjectRunStatus In m_ProjectStatuses.Where(
                Function(item As ProjectRunStatus) Not m_DeferredProjects.Contains(item.ProjectFile))
            Dim prefix As String = GetProjectName(status.ProjectFile) & ": "
            prefixes.Add(prefix)

            Dim row As New ReportMail.ProjectRow() With {
                .ProjectFile = status.ProjectFile, .State = status.State, .Detail = status.Detail}
            Try
                ' For an OK status RunAll stored the archive path in Detail, so the archive size
                ' can be reported.
                If status.State = "OK" AndAlso File.Exists(status.Detail) Then
                    row.ArchiveFile = status.Detail
                    row.ArchiveBytes = New FileInfo(status.Detail).Length
                End If
                Dim latest As FileInfo = FindLatestBackup(m_Settings, status.ProjectFile)
                If latest IsNot Nothing Then row.NewestBackup = latest.LastWriteTime
            Catch
            End Try
            If status.State <> "OK" Then
                ' The last log line that starts with "<project name>: " and contains ERROR becomes
                ' the row's error text, without the prefix and the "ERROR: " marker.
                Dim errorMessage As String = logLines.LastOrDefault(
                    Function(line As String) line.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso
                                             line.IndexOf("ERROR", StringComparison.Ordinal) >= 0)
                If errorMessage IsNot Nothing Then row.ErrorText = errorMessage.Substring(prefix.Length).Replace("ERROR: ", String.Empty)
            End If
            run.Rows.Add(row)
        Next

        ' Adds the lines that start with ERROR or WARNING and do not start with a project prefix,
        ' with duplicates removed and at most MaxMailMessages of them.
        run.Messages.AddRange((From line As String In logLines
                          Where (line.StartsWith("ERROR", StringComparison.Ordinal) OrElse
                                 line.StartsWith("WARNING", StringComparison.Ordinal)) AndAlso
                                Not prefixes.Any(Function(prefix As String) line.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))).
                              Distinct().Take(MaxMailMessages))
        Return run
    End Function

    ''' <summary>
    ''' The prefix "[yyyy-MM-dd HH:mm:ss] " is 22 characters long, with the closing bracket at index
    ''' 20. Lines without it, such as the continuation lines of an exception text, pass through
    ''' unchanged.
    ''' </summary>
    Private Shared Function StripLogTime(line As String) As String
        If line.StartsWith("[", StringComparison.Ordinal) AndAlso
           line.Length > 22 AndAlso line(20) = "]"c Then Return line.Substring(22)
        Return line
    End Function

    Public Shared Function DescribeMethod(method As BackupMethodKind) As String
        Select Case method
            Case BackupMethodKind.EplanOnly
                Return "EPLAN backup (.zw1) only"
            Case BackupMethodKind.ZipOnly
                Return "ZIP copy only"
            Case Else
                Return "EPLAN backup (.zw1), ZIP copy as fallback"
        End Select
    End Function

    ' Turns System.Net.Mail errors into a readable cause for the log.
    Public Shared Function DescribeMailFailure(failure As Exception) As String
        Dim root As Exception = failure
        While root.InnerException IsNot Nothing
            root = root.InnerException
        End While

        Dim socketCause As Net.Sockets.SocketException = TryCast(root, Net.Sockets.SocketException)
        If socketCause IsNot Nothing AndAlso
           socketCause.SocketErrorCode = Net.Sockets.SocketError.AccessDenied Then
            Return "Windows blocked the connection to the mail server (" & socketCause.Message &
                "). A firewall or security program on this PC (Windows Firewall, GlassWire, antivirus) does not allow this program to connect. Allow outgoing connections for " & GetType(BackupEngine).Assembly.Location & " (a firewall rule is bound to the program path: allow it again after moving the program to another folder)."
        End If
        If socketCause IsNot Nothing Then
            Return "the mail server cannot be reached (" & socketCause.SocketErrorCode.ToString() & ": " &
                socketCause.Message & "). Check the SMTP server name, the port and the network."
        End If
        If TypeOf root Is System.Security.Authentication.AuthenticationException Then
            Return "the secure connection (SSL/TLS) failed: " & root.Message & ". Check the SSL setting and the port."
        End If
        Dim smtpCause As SmtpException = TryCast(failure, SmtpException)
        If smtpCause IsNot Nothing AndAlso root Is failure Then
            Return "the mail server refused the mail (" & smtpCause.StatusCode.ToString() & "): " & smtpCause.Message &
                " Check the SMTP login, the password and the sender address."
        End If
        Return If(root Is failure, failure.Message, failure.Message & " - " & root.Message)
    End Function

    Public Shared Function GetMailRecipients(settings As BackupSettings) As List(Of String)
        Return SplitMailAddresses(settings.MailTo)
    End Function

    ''' <summary>
    ''' Splits on semicolons, commas and whitespace, trims the parts and drops duplicates ignoring
    ''' case. For example, the same address listed twice in different case is kept once.
    ''' </summary>
    Public Shared Function SplitMailAddresses(text As String) As List(Of String)
        Return If(text, String.Empty).Split(New Char() {";"c, ","c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(address As String) address.Trim()).Where(Function(address As String) address.Length > 0).
            Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Requires an @ after the first character, a MailAddress parse whose address equals the
    ''' trimmed input, which rejects display-name forms, and a dot in the host.
    ''' </summary>
    Public Shared Function IsValidMailAddress(address As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(address) OrElse address.IndexOf("@"c) <= 0 Then Return False
            Dim mailAddress As New MailAddress(address.Trim())
            Return String.Equals(mailAddress.Address, address.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                   mailAddress.Host.Contains(".")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An empty string means a mail can be attempted. Otherwise the missing fields and the invalid
    ''' recipients are joined with "; ".
    ''' </summary>
    Public Shared Function GetMailProblem(settings As BackupSettings) As String
        Dim missing As New List(Of String)
        If String.IsNullOrWhiteSpace(settings.SmtpServer) Then missing.Add("SMTP server")
        If String.IsNullOrWhiteSpace(settings.MailFrom) Then missing.Add("sender (From)")
        If GetMailRecipients(settings).Count = 0 Then missing.Add("recipient (To)")
        Dim problems As New List(Of String)
        If missing.Count > 0 Then
            problems.Add(String.Join(", ", missing) & " missing")
        End If
        Dim invalid As List(Of String) = GetMailRecipients(settings).
            Where(Function(address As String) Not IsValidMailAddress(address)).ToList()
        If invalid.Count > 0 Then
            problems.Add("not a valid mail address: " & String.Join(", ", invalid))
        End If
        Return String.Join("; ", problems)
    End Function

    ''' <summary>
    ''' With an HTML body the plain and HTML texts are added as alternate views and Body stays
    ''' empty. The log is sent as an in-memory UTF-8 attachment that is disposed together with the
    ''' message.
    ''' </summary>
    Public Shared Sub SendMail(settings As BackupSettings, subject As String, body As String,
            log As Action(Of String), Optional htmlBody As String = Nothing,
            Optional attachmentName As String = Nothing, Optional attachmentText As String = Nothing)
        Dim recipients As List(Of String) = GetMailRecipients(settings)
        log.Invoke("Sending mail '" & subject & "' to " & String.Join("; ", recipients) & " via " & settings.SmtpServer & ":" & settings.SmtpPort.ToString() &
            If(settings.SmtpSsl, " (SSL)", String.Empty))

        Using message As New MailMessage()
            message.From = New MailAddress(settings.MailFrom)
            For Each recipient As String In recipients
                message.To.Add(recipient)
            Next
            ' Subject and body may contain project names from the file
            ' system and are sent as UTF-8.
            message.Subject = subject
            message.SubjectEncoding = Encoding.UTF8
            message.BodyEncoding = Encoding.UTF8
            If String.IsNullOrEmpty(htmlBody) Then
                message.Body = body
            Else
                message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(
                    body, Encoding.UTF8, "text/plain"))
                message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(
                    htmlBody, Encoding.UTF8, "text/html"))
            End If
            ' The log is attached as UTF-8 text.
            If Not String.IsNullOrEmpty(attachmentText) Then
                Dim attachmentStream As New MemoryStream(Encoding.UTF8.GetBytes(attachmentText))
                Dim attachment As New Attachment(attachmentStream,
                    If(String.IsNullOrEmpty(attachmentName), "Backup.log", attachmentName),
                    "text/plain")
                attachment.ContentType.CharSet = "utf-8"
                message.Attachments.Add(attachment)
            End If

            Using client As New SmtpClient(settings.SmtpServer, settings.SmtpPort)
                client.EnableSsl = settings.SmtpSsl
                ' Sixty seconds per attempt; SendReportMail handles a timeout like any other
                ' failure.
                client.Timeout = 60000
                If String.IsNullOrWhiteSpace(settings.SmtpUser) Then
                    ' Without a user name the Windows account of the
                    ' process logs in.
                    client.UseDefaultCredentials = True
                    log.Invoke("SMTP login as the Windows account " & Environment.UserDomainName & "\" & Environment.UserName & ".")
                Else
                    client.UseDefaultCredentials = False
                    ' The password comes from GetSmtpPassword, and the log line only states
                    ' whether a stored password exists.
                    client.Credentials = New Net.NetworkCredential(settings.SmtpUser, settings.GetSmtpPassword())
                    log.Invoke("SMTP login as " & settings.SmtpUser &
                        If(settings.SmtpPasswordProtected.Length > 0, " with the stored password.", " without password."))
                End If
                client.Send(message)
            End Using
        End Using
    End Sub

#End Region

End Class
