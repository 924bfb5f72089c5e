Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>One installed EPLAN platform version.</summary>
Public Class EplanInstallation
    Public Property Version As Version
    Public Property VersionText As String = String.Empty
    Public Property Executable As String = String.Empty

    Public Overrides Function ToString() As String
        Return VersionText & " (" & Executable & ")"
    End Function
End Class

''' <summary>
''' Finds the installed EPLAN versions, reads the version a project was last saved with and
''' chooses the installation that may back it up without converting it.
''' </summary>
Public NotInheritable Class EplanVersions
    ' The ProjectInfo.xml property that holds the EPLAN version of the project's last save.
    Private Const VersionPropertyName As String = "Eplan version of the last modification or update"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The EPLAN platforms under Program Files\EPLAN\[...\]Platform\&lt;version&gt;\Bin\EPLAN.exe,
    ''' where BackupSettings.FindEplanExecutable looks; the version is the &lt;version&gt; folder.
    ''' The platform serves every variant, which is passed to EPLAN on its command line.
    ''' </summary>
    Public Shared Function FindInstallations(variantName As String) As List(Of EplanInstallation)
        Dim installations As New List(Of EplanInstallation)()
        Dim root As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "EPLAN")
        If Not Directory.Exists(root) Then Return installations
        For Each platformFolder As String In BackupSettings.SafeGetDirectories(root, "Platform").Concat(BackupSettings.SafeGetDirectories(root, "*").SelectMany(Function(folder) BackupSettings.SafeGetDirectories(folder, "Platform")))
            For Each versionFolder As String In BackupSettings.SafeGetDirectories(platformFolder, "*")
                Dim executable As String = Path.Combine(versionFolder, "Bin", "EPLAN.exe")
                Dim version As Version = ParseVersion(Path.GetFileName(versionFolder))
                If version IsNot Nothing AndAlso File.Exists(executable) Then
                    installations.Add(New EplanInstallation() With {.Version = version, .VersionText = FormatVersion(version), .Executable = Path.GetFullPath(executable)})
                End If
            Next
        Next
        Return installations.OrderBy(Function(installation) installation.Version).ToList()
    End Function

    ''' <summary>
    ''' The EPLAN version the project was last saved with, from ProjectInfo.xml in its database
    ''' folder; empty when there is none or it cannot be read.
    ''' </summary>
    Public Shared Function ReadProjectVersion(projectFile As String) As String
        Try
            Dim document As New XmlDocument()
            document.Load(Path.Combine(BackupEngine.ResolveEdbFolder(projectFile), "ProjectInfo.xml"))
            For Each element As XmlElement In document.GetElementsByTagName("*")
                If element.Attributes.Cast(Of XmlAttribute)().Any(Function(attribute) attribute.Value = VersionPropertyName) Then
                    Return element.InnerText.Trim()
                End If
            Next
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>The leading numbers of a version text as major.minor.build, e.g. "2024.0.3.21408" gives 2024.0.3; Nothing when it has none.</summary>
    Public Shared Function ParseVersion(text As String) As Version
        Dim match As Match = Regex.Match(If(text, String.Empty).Trim(), "^(\d+)\.(\d+)(?:\.(\d+))?")
        If Not match.Success Then Return Nothing
        Return New Version(CInt(match.Groups(1).Value), CInt(match.Groups(2).Value), If(match.Groups(3).Success, CInt(match.Groups(3).Value), 0))
    End Function

    Public Shared Function FormatVersion(version As Version) As String
        If version Is Nothing Then Return String.Empty
        Return String.Format("{0}.{1}.{2}", version.Major, version.Minor, Math.Max(0, version.Build))
    End Function

    ''' <summary>
    ''' The installation of the project's own version, otherwise the newest other update of the
    ''' same main version; never another main version, which could convert the project, and
    ''' nothing for an unknown project version. <paramref name="detail"/> says which rule chose,
    ''' or why none did.
    ''' </summary>
    Public Shared Function SelectForProject(projectVersion As String, installations As List(Of EplanInstallation), ByRef detail As String) As EplanInstallation
        Dim version As Version = ParseVersion(projectVersion)
        If version Is Nothing Then
            detail = "the project's EPLAN version is unknown (no readable ProjectInfo.xml)"
            Return Nothing
        End If
        Dim exact As EplanInstallation = installations.FirstOrDefault(Function(installation) installation.VersionText = FormatVersion(version))
        If exact IsNot Nothing Then
            detail = "same version"
            Return exact
        End If
        Dim sameMain As EplanInstallation = installations.Where(Function(installation) installation.Version.Major = version.Major AndAlso installation.Version.Minor = version.Minor).
            OrderByDescending(Function(installation) installation.Version).FirstOrDefault()
        If sameMain IsNot Nothing Then
            detail = String.Format("newest installed update of main version {0}.{1}", version.Major, version.Minor)
            Return sameMain
        End If
        detail = String.Format("no EPLAN {0}.{1}.x installed; another main version could convert the project", version.Major, version.Minor)
        Return Nothing
    End Function
End Class
