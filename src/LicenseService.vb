Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text
Imports ZenviNorLifecycle
Imports Microsoft.Win32

''' <summary>
''' ZenviNor license handling (offline licensing via the License Generator).
'''
''' Every Auto Backup license includes unattended service and Task Scheduler
''' use. The trial allows it too; Free mode is interactive-only.
'''
''' STATES:
''' - LICENSED: a valid, signed license for this program and machine.
''' - TRIAL: no license, but the 14-day free trial has not expired. The copy runs in full mode
'''   (at most 5 projects and 5 EPLAN versions).
''' - FREE: no license and the trial has ended. The copy runs in Free mode:
'''   backup and restore work, but limited to 3 projects
'''   and 2 EPLAN versions; for bigger limits a license is needed.
''' - EXPIRED: there was a license or trial but it is over.
''' - BLOCKED: licensing data exists but cannot authorize anything.
'''
''' NOTE: the limits and the public key must match the License Generator
''' that holds the private key.
''' </summary>
Public NotInheritable Class LicenseService

    ''' <summary>
    ''' Every refusal from RequireUnattended starts with this text; the current state and any
    ''' problem are appended after it.
    ''' </summary>
    Public Const UnattendedLicenseMessage As String =
        "Windows service and Task Scheduler require a valid CalnoVik license or an active trial. " &
        "Every Auto Backup license includes both modes. In Free mode, choose 'This window' or run a manual backup."

    ' Must match the public key belonging to the private key of the ZENVINOR_License_Generator.
    ' (RSA PUBLIC KEY)
    Private Const PublicKeyBase64 As String =
        "MIIBojANBgkqhkiG9w0BAQEFAAOCAY8AMIIBigKCAYEAyW0WlaEcmq67v5NMdiEaSXgK" &
        "qTczW885DO14eo2n/B1r924WTPGQcw0064JIH1QdoUZDyNFnnn4zb83AeUIp7ebSOZNh" &
        "ctzJmMjjVmeZGrzLwSllOcWwAlC6LMw4lIGjM6oj02gv1V3ZJ0wbkph4XJjniJ+16StH" &
        "yYmdaUodD5szTeN8FVkiz0LM8JW7t7VQt+bahJr96yuXK4HwojcL5HoElHPbXYRni1sM" &
        "wCTFUu5Rg6EhXpLN9PKlL/DabSmqYcpDftLAh0zYUMwVX6zE+udWQj8lUcQfyxw53jp+" &
        "Z6j8VQlV294UF4e3Lis+3kQMuU6lKaObElF/V2aTvcG38ulh77kEL1ouhq6/EvKFWPX1" &
        "AEWYA3DHQpphIz+h1OAysqFeW/NO9s+D8Of7MepcoTwAq0IUNUw/rH/ixAHutGar9c13" &
        "LbGH5YIdTDjqkDo4Qr556aA8Gh4FbEJsw5ll5kC+XFR6G8C4Nk10dTQDqCn1PP/rx5jR" &
        "WE8p9V31O+kJAgMBAAE="

    ' Duration of the FULL FREE TRIAL
    Public Const TrialDays As Integer = 14

    ' Full trial limits AND the limits that always apply in a not licensed copy (Free mode).
    ' If you ever change these numbers, they must be the same as in the License Generator!
    ' (Free: max 3 projects, 2 EPLAN versions.)
    Public Const TrialMaxProjects As Integer = 5
    ''' <summary>
    ''' These limits apply to Trial only. Expired and Free both fall through to the Free limits
    ''' below.
    ''' </summary>
    Public Const TrialMaxEplanVersions As Integer = 5
    Public Const FreeMaxProjects As Integer = 3
    Public Const FreeMaxEplanVersions As Integer = 2

    ' Secret of the trial checksum (prevents the simple deletion/manipulation of the trial file).
    Private Const TrialSalt As String = "ZENVINOR_AUTOBACKUP_TRIAL_2026"

    ' Backup of the trial start: in a Registry value. Not cleared with file deletion.
    Private Const TrialRegistryPath As String = "Software\ZenviNor\AutoBackupAtNight"
    ''' <summary>
    ''' Stored under the current user's hive, so a run under another Windows account reads and
    ''' writes its own copy of the trial data.
    ''' </summary>
    Private Const TrialRegistryValueName As String = "TrialData"

    ' The EXACT product name expected in a license; A license for a different program is not valid.
    Public Const ProductName As String = "Auto Backup"
    ''' <summary>
    ''' Accepted in addition to ProductName. They are compared after NormalizeProduct, so spacing
    ''' and case do not matter.
    ''' </summary>
    Private Shared ReadOnly FormerProductNames As String() = {"CalnoVik", "Auto Backup At Night"}

    Private Sub New()
    End Sub

    ' Fail-fast gate for every unattended backup surface: requires a
    ' license or an active trial.
    Public Shared Sub RequireUnattended()
        ' Passing True means the very first unattended run on a machine with no trial data starts
        ' the trial and writes its start date.
        Dim license = GetLicense(True)
        If Not license.AllowsUnattended Then
            Throw New InvalidOperationException(UnattendedLicenseMessage &
                " Current state: " & license.Describe() &
                If(license.Problem.Length > 0, " - " & license.Problem, String.Empty))
        End If
    End Sub

    ''' <summary>
    ''' Whether a license (even a valid, signed one) belongs to this program. Empty
    ''' string if it is fine, otherwise the reason. LicensePolicy already verifies the product
    ''' signed by the private key, so this is an additional, explanatory check:
    ''' we do not want to show the message "invalid license signature: not a ZenviNor license"
    ''' to the user when the key is e.g. for ZenviNor Startup Suite.
    ''' </summary>
    Public Shared Function GetProductProblem(info As LicenseInfo) As String
        ' Checked before normalizing, so this case gets its own message instead of the generic
        ' "different program" one.
        If info.Product.Length = 0 Then
            Return "the license has no program name (made with an older License Generator, e.g. for ZenviNor Startup Suite)"
        End If

        Dim product = NormalizeProduct(info.Product)
        ' Both sides are normalized, so "auto backup" and "AutoBackup" match ProductName.
        If product = NormalizeProduct(ProductName) OrElse FormerProductNames.Any(Function(name) NormalizeProduct(name) = product) Then Return String.Empty
        Return "the license is for the program """ & info.Product & """, not for ""Auto Backup"""
    End Function

    ' Takes only letters and numbers of the name, and everything lowercase:
    ' "CalnoVik", "calnovik" and "Auto Backup" are all the same, but
    ' "ZenviNor Startup Suite" is clearly not.
    Private Shared Function NormalizeProduct(name As String) As String
        If name Is Nothing Then name = String.Empty
        ' For example, "Auto Backup" becomes "autobackup". A Nothing name becomes an empty string.
        Return New String(name.Where(Function(character) Char.IsLetterOrDigit(character)).ToArray()).ToLowerInvariant()
    End Function

    Public Shared Function GetLicenseFolder() As String
        Return Path.Combine(BackupSettings.GetDataFolder(), "License")
    End Function

    Public Shared Function GetLicenseFile() As String
        Return Path.Combine(GetLicenseFolder(), "license.lic")
    End Function

    Private Shared Function GetTrialFile() As String
        Return Path.Combine(GetLicenseFolder(), "trial.dat")
    End Function

    ' Marker: the user explicitly removed their license! We never re-start the
    ' trial after an intentional removal, otherwise it would be a trick to disable the limits.
    Private Shared Function GetUnregisteredFlagFile() As String
        Return Path.Combine(GetLicenseFolder(), "license_unregistered.flag")
    End Function

    ''' <summary>
    ''' The current state of the license / trial. startTrial: Can a trial be started if there is no license?
    ''' (The deployment check can be carried out with False.) The license is verified for SIGNATURE and
    ''' validity: if verification fails (e.g. an expired license or data signed with the wrong
    ''' key), the state is Blocked with the reason in Problem.
    ''' </summary>
    Public Shared Function GetLicense(Optional startTrial As Boolean = True) As LicenseInfo
        Dim info As New LicenseInfo()
        Dim licensePath = GetLicenseFile()

        ' A receipt with no license file and no unregister flag means license.lic was deleted by
        ' hand. The result is Blocked with zero limits, so deleting the file cannot fall through
        ' to Trial or Free.
        If Not File.Exists(licensePath) AndAlso File.Exists(Path.Combine(GetLicenseFolder(), "license.receipt")) AndAlso Not File.Exists(GetUnregisteredFlagFile()) Then
            Return New LicenseInfo() With {.State = LicenseState.Blocked, .MaxProjects = 0, .MaxEplanVersions = 0,
                                           .Problem = "The installed license file was removed outside the license dialog. Restore/reissue the license; deleting it does not start Free/trial mode."}
        End If

        If File.Exists(licensePath) Then
            Try
                ' Trim drops stray whitespace or a trailing newline. Any exception from validation
                ' becomes a Blocked state with the exception message as Problem.
                Return ReadLifecycleLicense(File.ReadAllText(licensePath, Encoding.UTF8).Trim())
            Catch ex As Exception
                Return New LicenseInfo() With {.State = LicenseState.Blocked, .MaxProjects = 0, .MaxEplanVersions = 0, .Problem = ex.Message}
            End Try
        Else
            Dim daysLeft = 0
            ' After an explicit Unregister the trial is never offered again, even if trial data
            ' would still be valid.
            If Not File.Exists(GetUnregisteredFlagFile()) AndAlso IsTrialValid(startTrial, daysLeft) Then
                info.State = LicenseState.Trial
                info.TrialDaysLeft = daysLeft
                info.MaxProjects = TrialMaxProjects
                info.MaxEplanVersions = TrialMaxEplanVersions
                Return info
            End If
            ' Expired only means a trial file exists. Expired and Free get the same Free limits
            ' below.
            info.State = If(File.Exists(GetTrialFile()), LicenseState.Expired, LicenseState.Free)
        End If

        info.MaxProjects = FreeMaxProjects
        info.MaxEplanVersions = FreeMaxEplanVersions
        Return info
    End Function

    ''' <summary>
    ''' Checks the key and, if it's valid, saves it. On failure
    ''' there is no change.
    ''' </summary>
    Public Shared Function Activate(licenseKey As String, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty
        Dim key = If(licenseKey, String.Empty).Trim()

        If key.Length = 0 Then
            errorMessage = "The license key is empty."
            Return False
        End If

        Try
            LicensePolicy.Validate(key, ProductName, GetType(LicenseService).Assembly.GetName().Version.ToString(3), GetMachineId(), GetLicenseFolder(), False, Nothing)
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

        Directory.CreateDirectory(GetLicenseFolder())
        ' The receipt records that a license was installed. From now on, a missing license.lic
        ' counts as Blocked unless the unregister flag exists.
        SignedDocuments.AtomicWrite(Path.Combine(GetLicenseFolder(), "license.receipt"), key)
        SignedDocuments.AtomicWrite(GetLicenseFile(), key)
        ' Removing the flag re-enables the receipt check in GetLicense.
        If File.Exists(GetUnregisteredFlagFile()) Then File.Delete(GetUnregisteredFlagFile())
        Return True
    End Function

    ' Marking an explicit intentional removal of the license: This does not start
    ' the trial. As a result, the copy stays in Free mode with its project and EPLAN version limits.
    Public Shared Sub Unregister()
        ' Without this check, removing a blocked license would turn a Blocked copy into Free mode.
        If GetLicense(False).State = LicenseState.Blocked Then
            Throw New InvalidOperationException("A blocked license cannot be removed to start Free/trial mode. Replace it with a valid reissued license or import current signed status; local help remains available.")
        End If
        Directory.CreateDirectory(GetLicenseFolder())
        ' The flag is written before the deletions. If the process stops halfway, the receipt
        ' check in GetLicense is already bypassed, and the copy shows Free rather than Blocked.
        File.WriteAllText(GetUnregisteredFlagFile(), DateTime.UtcNow.ToString("o"))
        If File.Exists(GetLicenseFile()) Then File.Delete(GetLicenseFile())
        If File.Exists(Path.Combine(GetLicenseFolder(), "license.receipt")) Then File.Delete(Path.Combine(GetLicenseFolder(), "license.receipt"))
    End Sub

    ' Called on each startup: Verifies the SIGNATURE, PROGRAM NAME IN LICENSE,
    ' validity period and machine.
    Private Shared Function ReadLifecycleLicense(key As String) As LicenseInfo
        Dim entitlements = LicensePolicy.Validate(key, ProductName, GetType(LicenseService).Assembly.GetName().Version.ToString(3), GetMachineId(), GetLicenseFolder(), True, Nothing)
        Return New LicenseInfo() With {.State = LicenseState.Licensed, .LicenseId = entitlements.LicenseId, .Product = entitlements.Product,
            .Username = entitlements.Username, .Company = entitlements.Company, .MachineId = entitlements.MachineId,
            .IssuedAt = entitlements.IssuedAt, .ExpiresAt = entitlements.ExpiresAt, .GraceDays = entitlements.GraceDays,
            .MaxProjects = entitlements.MaxProjects, .MaxEplanVersions = entitlements.MaxEplanVersions, .LifecycleStatus = entitlements.Status}
    End Function

    ' Checks that the installed license allows the given update.
    Public Shared Sub CheckLifecycleUpdateRights(update As Dictionary(Of String, Object))
        If File.Exists(GetLicenseFile()) Then
            ' With no license file this returns without any check. An invalid installed license
            ' makes Validate throw.
            LicensePolicy.CheckUpdateRights(LicensePolicy.Validate(File.ReadAllText(GetLicenseFile()).Trim(), ProductName, GetType(LicenseService).Assembly.GetName().Version.ToString(3), GetMachineId(), GetLicenseFolder(), True, Nothing), update)
        End If
    End Sub

    ' Machine lock: a short, stable PC identifier.
    Public Shared Function GetMachineId() As String
        Try
            Dim parts As New StringBuilder()
            parts.Append(Environment.MachineName)
            ' Only the first interface with a non-empty physical address is used. A change of the
            ' machine name or of that address changes the ID, and then stored trial checksums and
            ' machine-bound licenses no longer match.
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim address = nic.GetPhysicalAddress().ToString()
                If Not String.IsNullOrEmpty(address) Then
                    parts.Append(address)
                    Exit For
                End If
            Next
            Using sha As SHA256 = SHA256.Create()
                ' The result is 64 lowercase hex characters, with no separators.
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(parts.ToString()))).Replace("-", String.Empty).ToLowerInvariant()
            End Using
        Catch
            ' Every machine where this fails gets the same ID.
            Return "unknown"
        End Try
    End Function

    ' Returns (at most) the "maxVersions" most recent installations,
    ' in ascending order. (Only these are monitored.)
    Public Shared Function GetAllowedInstallations(installations As List(Of EplanInstallation), maxVersions As Integer) As List(Of EplanInstallation)
        ' For example, versions 2022, 2023, 2024 and 2025 with maxVersions 2 give 2024, 2025. A
        ' negative maxVersions gives an empty list.
        Return installations.OrderByDescending(Function(installation) installation.Version).Take(Math.Max(0, maxVersions)).OrderBy(Function(installation) installation.Version).ToList()
    End Function

    ' ---- Key Decode: Format <base64url JSON payload>.<base64url Signature> ----

    Private Shared Function DecodeKey(licenseKey As String, ByRef problem As String) As Dictionary(Of String, Object)
        ' The key must contain exactly one dot.
        Dim parts = licenseKey.Split("."c)
        If parts.Length <> 2 Then
            problem = "invalid license format (expected <payload>.<signature>)"
            Return Nothing
        End If

        Dim payloadBytes As Byte()
        Dim signatureBytes As Byte()
        Try
            payloadBytes = FromBase64Url(parts(0))
            signatureBytes = FromBase64Url(parts(1))
        Catch
            problem = "invalid license format (not base64url)"
            Return Nothing
        End Try

        ' The signature is checked before the JSON is parsed, so unsigned content is never
        ' deserialized.
        If Not VerifySignature(payloadBytes, signatureBytes) Then
            problem = "invalid license signature (not a ZenviNor license, or changed)"
            Return Nothing
        End If

        Try
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Return serializer.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(payloadBytes))
        Catch ex As Exception
            problem = "the license content cannot be read: " & ex.Message
            Return Nothing
        End Try
    End Function

    ' Data from the (now) verified payload
    Private Shared Sub FillFromPayload(info As LicenseInfo, payload As Dictionary(Of String, Object))
        info.Product = GetText(payload, "Product")
        info.Username = GetText(payload, "Username")
        info.Company = GetText(payload, "Company")
        info.MachineId = GetText(payload, "MachineId")
        info.IssuedAt = GetDate(payload, "IssuedAt")
        info.ExpiresAt = GetDate(payload, "ExpiresAt")
        ' A negative or missing grace period becomes 0.
        info.GraceDays = Math.Max(0, GetNumber(payload, "GraceDays"))
        info.MaxProjects = GetNumber(payload, "MaxProjects")
        info.MaxEplanVersions = GetNumber(payload, "MaxEplanVersions")
    End Sub

    Private Shared Function GetText(payload As Dictionary(Of String, Object), name As String) As String
        Dim value As Object = Nothing
        ' A missing or null field reads as an empty string, never Nothing.
        If Not payload.TryGetValue(name, value) OrElse value Is Nothing Then Return String.Empty
        Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function GetNumber(payload As Dictionary(Of String, Object), name As String) As Integer
        Dim number As Integer
        ' A missing or non-numeric value gives 0, which for the limit fields means no projects or
        ' versions.
        If Integer.TryParse(GetText(payload, name), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
            Return number
        End If
        Return 0
    End Function

    Private Shared Function GetDate(payload As Dictionary(Of String, Object), name As String) As Nullable(Of DateTime)
        Dim value As Object = Nothing
        If Not payload.TryGetValue(name, value) OrElse value Is Nothing Then Return Nothing
        ' JavaScriptSerializer can already hand back a DateTime for its own date format.
        If TypeOf value Is DateTime Then Return CType(value, DateTime).ToUniversalTime()

        Dim parsed As DateTime
        ' RoundtripKind keeps a "Z" or an offset. A value without a zone stays Unspecified and is
        ' treated as local time by ToUniversalTime.
        If DateTime.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then
            Return parsed.ToUniversalTime()
        End If
        Return Nothing
    End Function

    Private Shared Function FromBase64Url(text As String) As Byte()
        Dim normalized = text.Replace("-", "+").Replace("_", "/")
        ' Base64url drops the padding. For example, a 6-character part (6 Mod 4 = 2) gets "=="
        ' appended. A remainder of 1 is left as it is and makes FromBase64String throw.
        Select Case normalized.Length Mod 4
            Case 2 : normalized &= "=="
            Case 3 : normalized &= "="
        End Select
        Return Convert.FromBase64String(normalized)
    End Function

    ''' <summary>
    ''' Verify the signature against the built-in RSA PUBLIC KEY.
    ''' Only the OWNER of the PRIVATE KEY can create a valid license.
    ''' </summary>
    Private Shared Function VerifySignature(data As Byte(), signature As Byte()) As Boolean
        Try
            Dim der As Byte() = Convert.FromBase64String(PublicKeyBase64)

            ' SubjectPublicKeyInfo DER structure read manually in .NET:
            ' SEQUENCE { SEQUENCE { OID rsaEncryption; ... }, BIT STRING { SEQUENCE { Modulus; Exponent } } }
            Dim pos As Integer = 0
            ReadTag(der, pos, &H30)      ' outer SEQUENCE
            Dim skipLen As Integer = ReadTag(der, pos, &H30)   ' OID SEQUENCE
            ' The returned length covers the whole algorithm sequence, so adding it moves past the
            ' OID and its parameters.
            pos += skipLen                    ' skip (the OID is always the same, RSA)
            ReadTag(der, pos, &H3)       ' BIT STRING
            ' The first byte of a BIT STRING holds the count of unused bits, not key data.
            pos += 1                        ' unused bit counter byte
            ReadTag(der, pos, &H30)      ' inner SEQUENCE (Modulus, Exponent)

            Dim modulus As Byte() = ReadInteger(der, pos)
            Dim exponent As Byte() = ReadInteger(der, pos)

            Using rsa As RSA = RSA.Create()
                rsa.ImportParameters(New RSAParameters() With {.Modulus = modulus, .Exponent = exponent})
                ' Hash and padding must be the same ones used when the key was signed, otherwise
                ' every license fails here.
                Return rsa.VerifyData(data, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            End Using
        Catch
            ' Malformed key data or signatures give False instead of an exception, so callers get
            ' the "invalid signature" message.
            Return False
        End Try
    End Function

    Private Shared Function ReadTag(der As Byte(), ByRef position As Integer, expectedTag As Integer) As Integer
        If der(position) <> expectedTag Then Throw New CryptographicException("Unexpected DER tag.")
        position += 1
        Dim length As Integer = der(position)
        position += 1
        ' Long form: the low 7 bits give how many length bytes follow. For example, 0x82 0x01 0x00
        ' means a length of 256.
        If (length And &H80) <> 0 Then
            Dim lengthBytes As Integer = length And &H7F
            length = 0
            For i As Integer = 1 To lengthBytes
                length = (length << 8) Or der(position)
                position += 1
            Next
        End If
        Return length
    End Function

    Private Shared Function ReadInteger(der As Byte(), ByRef position As Integer) As Byte()
        Dim length As Integer = ReadTag(der, position, &H2)
        Dim start As Integer = position
        position += length
        ' Leading zero bytes are stripped (the number is positive)
        While length > 1 AndAlso der(start) = &H0
            start += 1 : length -= 1
        End While
        Dim buffer As Byte() = New Byte(length - 1) {}
        Array.Copy(der, start, buffer, 0, length)
        Return buffer
    End Function

    ''' <summary>
    ''' Software trial control. The start date is saved in the file AND the Registry
    ''' as well; the earliest valid date found counts. Thus, deleting any
    ''' of the copies does not restart the trial.
    ''' </summary>
    Private Shared Function IsTrialValid(startTrial As Boolean, ByRef daysLeft As Integer) As Boolean
        Dim machineId = GetMachineId()
        Dim start As Nullable(Of DateTime) = Nothing
        Dim foundCorrupt As Boolean = False

        ' The file and the registry are read the same way. An empty or missing store is ignored,
        ' not counted as corrupt.
        For Each content In {ReadTrialFile(), ReadTrialRegistry()}
            If String.IsNullOrEmpty(content) Then Continue For
            Dim parts = content.Split("|"c)
            Dim parsedTime As DateTime
            ' The checksum includes the machine ID, so trial data copied from another PC reads as
            ' corrupt here.
            If parts.Length <> 2 OrElse parts(1) <> ComputeTrialHash(machineId, parts(0)) OrElse
               Not DateTime.TryParse(parts(0), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsedTime) Then
                foundCorrupt = True
            ElseIf Not start.HasValue OrElse parsedTime.ToUniversalTime() < start.Value Then
                start = parsedTime.ToUniversalTime()
            End If
        Next

        ' Only changed data was found (the file or Registry has been tampered with): We do not
        ' start the trial over.
        If foundCorrupt AndAlso Not start.HasValue Then
            daysLeft = 0
            Return False
        End If

        If Not start.HasValue Then
            ' First run on a PC: the start date of the trial is now, saved in
            ' both stores.
            If Not startTrial Then
                ' This check-only path reports a fresh trial but writes nothing, so no trial is
                ' started.
                daysLeft = TrialDays
                Return True
            End If
            ' The trial starts here only when the caller allowed it.
            start = DateTime.UtcNow
        End If

        Dim startText = start.Value.ToString("o", CultureInfo.InvariantCulture)
        ' Both stores are rewritten with the chosen start. A deleted or corrupt copy is replaced,
        ' as long as the other copy was valid.
        WriteTrial(startText & "|" & ComputeTrialHash(machineId, startText))
        ' Both stores are written, so a deleted copy is restored; the earlier date remains.

        Dim elapsed As Integer = CInt(Math.Floor((DateTime.UtcNow - start.Value).TotalDays))

        ' Elapsed days are rounded down. After 13.5 days, elapsed is 13 and 1 day is left. After
        ' 14.2 days, 0 days are left and the trial has ended.
        daysLeft = Math.Max(0, TrialDays - elapsed)
        ' At exactly 14.0 days the trial is still valid while daysLeft is already 0.
        Return DateTime.UtcNow <= start.Value.AddDays(TrialDays)
    End Function

    Private Shared Function ReadTrialFile() As String
        Try
            If File.Exists(GetTrialFile()) Then Return File.ReadAllText(GetTrialFile()).Trim()
        Catch
        End Try
        Return String.Empty
    End Function

    Private Shared Function ReadTrialRegistry() As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(TrialRegistryPath)
                If key IsNot Nothing Then
                    Return Convert.ToString(key.GetValue(TrialRegistryValueName, String.Empty), CultureInfo.InvariantCulture).Trim()
                End If
            End Using
        Catch
        End Try
        Return String.Empty
    End Function

    Private Shared Sub WriteTrial(data As String)
        Try
            ' Each store is written only when its content differs, and in its own Try, so a
            ' failure writing one store does not stop the other.
            If ReadTrialFile() <> data Then
                Directory.CreateDirectory(GetLicenseFolder())
                File.WriteAllText(GetTrialFile(), data)
            End If
        Catch
        End Try
        Try
            If ReadTrialRegistry() <> data Then
                ' CreateSubKey creates the key path if it is missing and opens it for writing.
                Using key = Registry.CurrentUser.CreateSubKey(TrialRegistryPath)
                    key.SetValue(TrialRegistryValueName, data)
                End Using
            End If
        Catch
        End Try
    End Sub

    ' Trial checksum: SHA256 hash of the machine id, the start date and the salt,
    ' so the start date cannot be changed unnoticed.
    Private Shared Function ComputeTrialHash(machineId As String, firstRun As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(machineId & "|" & firstRun & "|" & TrialSalt))).Replace("-", String.Empty).ToLowerInvariant()
        End Using
    End Function

    Private Shared Sub DeleteQuietly(fileName As String)
        Try
            If File.Exists(fileName) Then File.Delete(fileName)
        Catch
        End Try
    End Sub

End Class
