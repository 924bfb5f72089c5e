Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text

''' <summary>
''' The Windows account a service or scheduled task runs as: its name, the password check, the
''' logon right and the hand-over of a checked password to the elevated copy of the program.
''' </summary>
Public NotInheritable Class RunAccount
    ' LOGON32_LOGON_NETWORK only checks the password; LOGON32_PROVIDER_DEFAULT.
    Private Const LogonNetwork As Integer = 3
    Private Const LogonProviderDefault As Integer = 0
    ' POLICY_CREATE_ACCOUNT Or POLICY_LOOKUP_NAMES
    Private Const PolicyAccess As Integer = &H810

    ''' <summary>
    ''' Protect and Unprotect must get identical entropy, like the SMTP password in BackupSettings.
    ''' </summary>
    Private Shared ReadOnly PendingPasswordEntropy As Byte() = Encoding.UTF8.GetBytes("ZenviNor.AutoBackupAtNight.PendingPassword")

    <StructLayout(LayoutKind.Sequential)>
    Private Structure LsaObjectAttributes
        Public Length As Integer
        Public RootDirectory As IntPtr
        Public ObjectName As IntPtr
        Public Attributes As Integer
        Public SecurityDescriptor As IntPtr
        Public SecurityQualityOfService As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure LsaUnicodeString
        Public Length As UShort
        Public MaximumLength As UShort
        <MarshalAs(UnmanagedType.LPWStr)> Public Buffer As String
    End Structure

    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function LogonUser(userName As String, domain As String, password As String, logonType As Integer, logonProvider As Integer, ByRef token As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll")>
    Private Shared Function LsaOpenPolicy(systemName As IntPtr, ByRef objectAttributes As LsaObjectAttributes, desiredAccess As Integer, ByRef policyHandle As IntPtr) As UInteger
    End Function

    <DllImport("advapi32.dll")>
    Private Shared Function LsaAddAccountRights(policyHandle As IntPtr, accountSid As Byte(), userRights As LsaUnicodeString(), countOfRights As Integer) As UInteger
    End Function

    <DllImport("advapi32.dll")>
    Private Shared Function LsaClose(policyHandle As IntPtr) As UInteger
    End Function

    <DllImport("advapi32.dll")>
    Private Shared Function LsaNtStatusToWinError(status As UInteger) As Integer
    End Function

    Private Sub New()
    End Sub

    ''' <summary>The signed-in account as DOMAIN\user.</summary>
    Public Shared Function GetCurrentUserName() As String
        Return Environment.UserDomainName & "\" & Environment.UserName
    End Function

    ''' <summary>DOMAIN\user and user@domain stay as they are; .\user names this computer.</summary>
    Public Shared Function NormalizeAccountName(name As String) As String
        Dim account As String = If(name, String.Empty).Trim()
        If account.StartsWith(".\", StringComparison.Ordinal) Then Return Environment.MachineName & account.Substring(1)
        Return account
    End Function

    ''' <summary>
    ''' "LocalSystem", the normalized other user, or for the current user the account stored when
    ''' the settings were collected (the elevated process that installs the service still names
    ''' the window's user).
    ''' </summary>
    Public Shared Function GetEffectiveAccount(settings As BackupSettings) As String
        Select Case settings.TaskAccount
            Case TaskAccountKind.LocalSystem
                Return "LocalSystem"
            Case TaskAccountKind.SpecificUser
                Return NormalizeAccountName(settings.RunAsUser)
            Case Else
                Return If(settings.RunAsUser.Length > 0, settings.RunAsUser, GetCurrentUserName())
        End Select
    End Function

    ''' <summary>Checks the password with Windows; the reason of a refusal goes to <paramref name="errorMessage"/>.</summary>
    Public Shared Function ValidateCredentials(account As String, password As String, ByRef errorMessage As String) As Boolean
        Try
            Dim splitAt As Integer = account.IndexOf("\"c)
            Dim token As IntPtr = IntPtr.Zero
            ' A user@domain name goes to Windows whole, without a domain.
            If Not LogonUser(account.Substring(splitAt + 1), If(splitAt < 0, Nothing, account.Substring(0, splitAt)), password, LogonNetwork, LogonProviderDefault, token) Then
                errorMessage = New Win32Exception(Marshal.GetLastWin32Error()).Message
                Return False
            End If
            CloseHandle(token)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Shared Function GetPendingPasswordFile() As String
        Return Path.Combine(BackupSettings.GetDataFolder(), "PendingPassword.dat")
    End Function

    ''' <summary>Hands the checked password to the elevated copy of the program, protected for this computer until it is taken.</summary>
    Public Shared Sub SavePendingPassword(password As String)
        Directory.CreateDirectory(BackupSettings.GetDataFolder())
        File.WriteAllBytes(GetPendingPasswordFile(), ProtectedData.Protect(Encoding.UTF8.GetBytes(password), PendingPasswordEntropy, DataProtectionScope.LocalMachine))
    End Sub

    ''' <summary>Takes the handed-over password once; "" with <paramref name="detail"/> saying why when there is none.</summary>
    Public Shared Function TakePendingPassword(ByRef detail As String) As String
        If Not File.Exists(GetPendingPasswordFile()) Then
            detail = "no password was handed over by the settings window"
            Return String.Empty
        End If
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(File.ReadAllBytes(GetPendingPasswordFile()), PendingPasswordEntropy, DataProtectionScope.LocalMachine))
        Catch ex As Exception
            detail = "the handed-over password could not be read: " & ex.Message
            Return String.Empty
        Finally
            DeletePendingPassword()
        End Try
    End Function

    Public Shared Sub DeletePendingPassword()
        Try
            File.Delete(GetPendingPasswordFile())
        Catch
        End Try
    End Sub

    ''' <summary>Grants a logon right such as "SeServiceLogonRight" through the local security policy.</summary>
    Public Shared Sub GrantRight(account As String, rightName As String)
        Dim sid As SecurityIdentifier = DirectCast(New NTAccount(NormalizeAccountName(account)).Translate(GetType(SecurityIdentifier)), SecurityIdentifier)
        Dim sidBytes(sid.BinaryLength - 1) As Byte
        sid.GetBinaryForm(sidBytes, 0)
        Dim attributes As New LsaObjectAttributes()
        Dim policy As IntPtr = IntPtr.Zero
        Dim status As UInteger = LsaOpenPolicy(IntPtr.Zero, attributes, PolicyAccess, policy)
        If status = 0 Then
            Try
                Dim right As New LsaUnicodeString() With {.Buffer = rightName, .Length = CUShort(rightName.Length * 2), .MaximumLength = CUShort(rightName.Length * 2 + 2)}
                status = LsaAddAccountRights(policy, sidBytes, {right}, 1)
            Finally
                LsaClose(policy)
            End Try
        End If
        If status <> 0 Then Throw New Win32Exception(LsaNtStatusToWinError(status))
    End Sub

    ''' <summary>Makes the installed service run as the account (Local System without a password), through sc.exe.</summary>
    Public Shared Sub SetServiceAccount(serviceName As String, account As String, password As String)
        Dim output As New StringBuilder()
        Dim arguments As String = String.Format("config {0} obj= ""{1}""", serviceName, account) &
            If(account = "LocalSystem", String.Empty, String.Format(" password= ""{0}""", password))
        If ServiceControl.RunSc(arguments, output) <> 0 Then
            ' The password is part of the sc command line, so it is blanked in the reason.
            Throw New InvalidOperationException(If(String.IsNullOrEmpty(password), output.ToString(), output.ToString().Replace(password, "********")).Trim())
        End If
    End Sub
End Class
