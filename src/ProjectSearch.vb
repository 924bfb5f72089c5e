Option Infer Off
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading

''' <summary>
'''     Searches a set of drives for project files and lists what it finds.
''' </summary>
Public NotInheritable Class ProjectSearch
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This layout must match the native Unicode find data exactly, including the fixed 260 and 14
    ''' character name buffers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WIN32_FIND_DATA
        Public dwFileAttributes As UInteger
        Public ftCreationTime As System.Runtime.InteropServices.ComTypes.FILETIME
        Public ftLastAccessTime As System.Runtime.InteropServices.ComTypes.FILETIME
        Public ftLastWriteTime As System.Runtime.InteropServices.ComTypes.FILETIME
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        ''' <summary>
        ''' For a reparse point this field holds its reparse tag, which IsLink reads.
        ''' </summary>
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Public cAlternateFileName As String
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function FindFirstFile(lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function FindClose(hFindFile As IntPtr) As Boolean
    End Function

    ''' <summary>
    '''     Top level folder names that belong to Windows, its updates or its
    '''     recovery data; they are not searched at the root of a drive.
    ''' </summary>
    Public Shared ReadOnly SystemRootFolders As String() = {"Windows", "$Recycle.Bin", "System Volume Information", "Recovery", "Config.Msi", "$WinREAgent", "$SysReset", "$Windows.~BT", "$Windows.~WS", "PerfLogs"}

    ''' <summary>
    '''     The outcome of one search run. Progress is published live through a
    '''     separately passed <see cref="Progress" /> instance instead.
    ''' </summary>
    Public Class Result
        Public ReadOnly Property Found As New List(Of String)
        Public Property FoldersChecked As Integer
        Public Property SkippedFolders As Integer
        Public Property Cancelled As Boolean
    End Class

    ''' <summary>
    '''     Live progress of a running search. Single field writes, safe to be read
    '''     from a UI timer on the UI thread.
    ''' </summary>
    Public Class Progress
        Public FoldersChecked As Integer
        Public ProjectsFound As Integer
        Public CurrentFolder As String = String.Empty
    End Class

    ''' <summary>
    '''     One drive as offered in the project search.
    ''' </summary>
    Public Class DriveChoice
        Public Property Root As String = String.Empty
        Public Property Text As String = String.Empty
        Public Property SelectedByDefault As Boolean

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' Bit 29 of a reparse tag marks a name surrogate, meaning the entry points to other data.
    ''' </summary>
    Private Const NameSurrogateTag As UInteger = &H20000000UI

    ''' <summary>
    '''     Searches all roots and all their sub trees for project files. Project
    '''     object store folders (.edb) are not entered, linked sub trees are
    '''     skipped so every folder is checked once, and system folders at the
    '''     root of a drive are skipped. Folders that cannot be read are counted
    '''     as skipped.
    ''' </summary>
    Public Shared Function Find(roots As IEnumerable(Of String), cancel As CancellationToken, progress As Progress) As Result
        Dim result As New Result()
        Dim pending As New Stack(Of String)()
        ' Roots are pushed in reverse, so the first root is searched first.
        For Each root As String In roots.Reverse()
            pending.Push(root)
        Next

        While pending.Count > 0
            ' Cancellation is checked between folders only. Results found so far are kept and
            ' still sorted.
            If cancel.IsCancellationRequested Then
                result.Cancelled = True
                Exit While
            End If
            Dim folder As String = pending.Pop()
            ' The folder is counted before it is read, so an unreadable folder counts as both
            ' checked and skipped.
            result.FoldersChecked += 1
            If progress IsNot Nothing Then
                progress.FoldersChecked = result.FoldersChecked
                progress.CurrentFolder = folder
            End If
            Try
                ' The pattern is only a pre-filter; IsProjectFile decides what counts as a
                ' project.
                For Each projectFile As String In Directory.EnumerateFiles(folder, "*.el?")
                    If BackupEngine.IsProjectFile(projectFile) Then
                        result.Found.Add(projectFile)
                    End If
                Next
                Dim atDriveRoot As Boolean = IsDriveRoot(folder)
                Dim subFolders As String() = Directory.GetDirectories(folder)
                ' Pushing in reverse order makes the subfolders pop in listing order, giving a
                ' depth-first walk.
                For i As Integer = subFolders.Length - 1 To 0 Step -1
                    If Not ShouldSkip(subFolders(i), atDriveRoot) Then
                        pending.Push(subFolders(i))
                    End If
                Next
            Catch ex As UnauthorizedAccessException
                result.SkippedFolders += 1
            Catch ex As IOException
                result.SkippedFolders += 1
            Catch ex As SecurityException
                result.SkippedFolders += 1
            End Try
            If progress IsNot Nothing Then
                progress.ProjectsFound = result.Found.Count
            End If
        End While

        ' Traversal order depends on the stack, so the list is sorted for a stable result.
        result.Found.Sort(StringComparer.OrdinalIgnoreCase)
        Return result
    End Function

    Private Shared Function IsDriveRoot(folder As String) As Boolean
        Dim root As String = Path.GetPathRoot(folder)
        ' Both sides are trimmed, so "C:\" and "C:" match the same root.
        Return root IsNot Nothing AndAlso String.Equals(root.TrimEnd("\"c), folder.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function ShouldSkip(subFolder As String, atDriveRoot As Boolean) As Boolean
        Dim name As String = Path.GetFileName(subFolder)
        ' Object store folders are skipped at any depth, system names only directly under a drive
        ' root.
        If name.EndsWith(".edb", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If atDriveRoot AndAlso SystemRootFolders.Contains(name, StringComparer.OrdinalIgnoreCase) Then
            Return True
        End If
        ' IsLink comes last because it is the only check that touches the disk.
        Return IsLink(subFolder)
    End Function

    ''' <summary>
    '''     Whether the given folder is a junction, a symbolic link or another
    '''     reparse point that leads elsewhere.
    ''' </summary>
    Public Shared Function IsLink(folder As String) As Boolean
        Dim attributes As FileAttributes
        Try
            attributes = File.GetAttributes(folder)
        Catch ex As IOException
            ' A folder whose attributes cannot be read is skipped like a link, not counted as a
            ' skipped folder.
            Return True
        Catch ex As UnauthorizedAccessException
            Return True
        End Try
        If (attributes And FileAttributes.ReparsePoint) <> FileAttributes.ReparsePoint Then
            Return False
        End If

        ' Name surrogates, such as symbolic links, junctions and mount points,
        ' lead to other data and count as links. Other reparse points keep
        ' their data under the same path and stay enterable.
        Dim findData As New WIN32_FIND_DATA()
        ' Without a trailing separator, the call returns the folder's own entry rather than its
        ' contents.
        Dim handle As IntPtr
        Try
            handle = FindFirstFile(folder.TrimEnd("\"c), findData)
        Catch ex As EntryPointNotFoundException
            ' Without the Windows find functions (under Mono) the type is not retrievable either.
            Return True
        End Try
        ' -1 is the invalid handle value returned on failure.
        If handle = New IntPtr(-1) Then
            ' A reparse point whose type is not retrievable is considered a link.
            Return True
        End If
        ' The find handle must be closed or it leaks.
        FindClose(handle)
        Return (findData.dwReserved0 And NameSurrogateTag) <> 0
    End Function

    ''' <summary>
    '''     The ready drives apart from optical ones, with fixed NTFS or ReFS
    '''     drives selected by default.
    ''' </summary>
    Public Shared Function GetDrives() As List(Of DriveChoice)
        Dim drives As New List(Of DriveChoice)()
        For Each info As DriveInfo In DriveInfo.GetDrives()
            Try
                ' IsReady is checked first because reading the format or size of a drive that is
                ' not ready throws.
                If Not info.IsReady OrElse info.DriveType = DriveType.CDRom Then
                    Continue For
                End If
                Dim format As String = info.DriveFormat
                Dim preselected As Boolean = info.DriveType = DriveType.Fixed AndAlso (String.Equals(format, "NTFS", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(format, "ReFS", StringComparison.OrdinalIgnoreCase))
                ' Network drives use the path from UncPath.FromMappedDrive as their search root,
                ' while the text still shows the drive letter.
                Dim drivePath As String = If(info.DriveType = DriveType.Network, UncPath.FromMappedDrive(info.Name), info.Name)
                Dim kind As String
                ' Fixed drives with another format, such as FAT, fall through to the cloud or
                ' virtual label.
                If preselected Then
                    kind = "local disk"
                ElseIf info.DriveType = DriveType.Network Then
                    kind = "network drive " & drivePath
                ElseIf info.DriveType = DriveType.Removable Then
                    kind = "removable drive"
                Else
                    kind = "cloud or virtual drive (" & format & ")"
                End If
                Dim label As String = If(String.IsNullOrWhiteSpace(info.VolumeLabel), String.Empty, "  " & info.VolumeLabel)
                drives.Add(New DriveChoice() With {
                    .Root = drivePath,
                    .Text = $"{info.Name.TrimEnd("\"c)}{label}   -   {kind}, {info.TotalSize / 1073741824.0:0} GB",
                    .SelectedByDefault = preselected
                })
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        Next
        Return drives
    End Function

End Class
