Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports System.Security.Cryptography
Imports Microsoft.Win32


Public Module LicenseManager

    Private Const REG_PATH As String = "Software\TalvaLin"
    Private Const API_BASE_URL As String = "https://api.license-portal.example"

    ' Offline grace period in days
    Private Const GRACE_DAYS As Integer = 7

#Region "Machine Fingerprint"

    ''' <summary>
    ''' Generates a stable, per-machine fingerprint.
    ''' Hash of MachineName|UserDomainName|OSVersion.
    ''' </summary>
    Public Function GetMachineFingerprint() As String
        ' Any change to the machine name, user domain or OS version string, such as an OS build
        ' update, gives a different fingerprint.
        Dim raw As String =
            Environment.MachineName & "|" &
            Environment.UserDomainName & "|" &
            Environment.OSVersion.VersionString

        Using sha As SHA256 = SHA256.Create()
            Dim bytes = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(raw))
            ' SHA-256 gives 32 bytes, so this is always 64 uppercase hex characters with the
            ' dashes removed.
            Return BitConverter.ToString(bytes).Replace("-", "")
        End Using
    End Function

#End Region

#Region "Local Validation State"

    ''' <summary>
    ''' Stores licence + validation state in registry.
    ''' </summary>
    Public Sub SaveLicenseSuccess(licenseKey As String, Optional country As String = "")
        SaveSettingValue("LicenseKey", licenseKey)
        ' The round-trip "o" format keeps the UTC marker, which IsWithinGracePeriod relies on when
        ' it parses the value back.
        SaveSettingValue("LastValidationUtc", DateTime.UtcNow.ToString("o"))
        SaveSettingValue("LastStatus", "valid")

        ' A blank country leaves any earlier stored country in place.
        If Not String.IsNullOrWhiteSpace(country) Then
            SaveSettingValue("LastCountry", country)
        End If
    End Sub

    ''' <summary>
    ''' Returns True if we have a recent successful validation within the 7-day grace window.
    ''' </summary>
    Public Function IsWithinGracePeriod() As Boolean
        Dim lastUtcText As String = LoadSettingValue("LastValidationUtc", "")
        If String.IsNullOrWhiteSpace(lastUtcText) Then Return False

        Dim lastUtc As DateTime
        ' RoundtripKind keeps the parsed value as UTC so the comparison with UtcNow is not shifted
        ' by the local offset. An unparseable value counts as no validation.
        If DateTime.TryParse(lastUtcText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, lastUtc) = False Then
            Return False
        End If

        Dim nowUtc As DateTime = DateTime.UtcNow
        ' Example: last validated at 10:00 UTC on the 1st, usage is allowed up to and including
        ' 10:00 UTC on the 8th.
        Dim graceEnd As DateTime = lastUtc.AddDays(GRACE_DAYS)

        Return nowUtc <= graceEnd
    End Function

#End Region

#Region "Registry Settings"

    ''' <summary>
    ''' Writes a string value under the application's registry key.
    ''' </summary>
    Public Sub SaveSettingValue(name As String, value As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(REG_PATH)
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' Reads a string value from the application's registry key.
    ''' </summary>
    Public Function LoadSettingValue(name As String, Optional defaultValue As String = "") As String
        ' CreateSubKey also opens an existing key, and it creates the key when absent, so key is
        ' not Nothing here even on first read.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(REG_PATH)
            ' Non-string registry values are returned through ToString.
            Dim value As Object = key.GetValue(name, defaultValue)
            If value IsNot Nothing Then
                Return value.ToString()
            End If
            Return defaultValue
        End Using
    End Function

#End Region

#Region "Validation Response Model (JSON)"

    ''' <summary>
    ''' Unified response model for the licence API JSON:
    '''  { status: "valid", licenseKey: "...", country: "GB" }
    ''' or
    '''  { status: "invalid" } etc.
    ''' </summary>
    Public Class LicenseResponse
        Public Property status As String
        Public Property country As String
    End Class

#End Region

#Region "Resend License API"

    ''' <summary>
    ''' Basic API response model used for /resend-license.
    ''' </summary>
    Public Class BasicApiResponse
        Public Property ok As Boolean
    End Class

    ''' <summary>
    ''' Calls the /resend-license endpoint to send the activation
    ''' email to the provided address.
    ''' </summary>
    Public Async Function ResendLicenseEmailAsync(email As String) As Task(Of BasicApiResponse)
        Dim url As String = "https://api.license-portal.example/resend-license"

        ' email must not be Nothing, because Trim is called on it.
        Dim bodyObj = New Dictionary(Of String, String) From {
            {"email", email.Trim()}
        }

        Dim json As String = JsonSerializer.Serialize(bodyObj)

        Using http As New HttpClient()
            http.Timeout = TimeSpan.FromSeconds(10)

            Using content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")

                ' A non-success status with a body is still parsed as JSON. The status code is
                ' used only when the body is empty. Parse and network exceptions reach the caller.
                Dim resp As HttpResponseMessage = Await http.PostAsync(url, content)
                Dim body As String = Await resp.Content.ReadAsStringAsync()

                Dim parsed As BasicApiResponse
                If String.IsNullOrWhiteSpace(body) Then
                    parsed = New BasicApiResponse With {
                        .ok = resp.IsSuccessStatusCode
                    }
                Else
                    parsed = JsonSerializer.Deserialize(Of BasicApiResponse)(
                        body,
                        New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                    )
                End If

                Return parsed
            End Using
        End Using
    End Function

#End Region

#Region "Startup Gate (Grace-Aware, Machine-Bound)"

    ''' <summary>
    ''' Called at app start:
    '''  - Requires a valid key against /validate (with machine fingerprint).
    '''  - If the server cannot be reached, allows usage within the grace period.
    ''' 
    ''' startupMode = True means: show a "Continue in trial mode" option in the dialog.
    ''' </summary>
    Public Async Function EnsureLicensedAsync(Optional owner As IWin32Window = Nothing, Optional startupMode As Boolean = True) As Task(Of Boolean)
        ' 1) Load key (if any)
        Dim key As String = LoadSettingValue("LicenseKey", "")

        ' First-run: if there is no licence key at all, show the dialog.
        If String.IsNullOrWhiteSpace(key) Then
            ' On first run the dialog's result decides startup. There is no online check and no
            ' grace fallback on this path.
            Using dlg As New frmLicense()
                dlg.StartupMode = startupMode

                If owner IsNot Nothing Then
                    Return (dlg.ShowDialog(owner) = DialogResult.OK)
                Else
                    Return (dlg.ShowDialog() = DialogResult.OK)
                End If
            End Using
        End If

        ' 2) Validate the key online; fall back to the grace period if offline.
        Try
            ' Any exception here lands in the Catch and falls back to the grace check. That
            ' includes a timeout, a non-success HTTP status or a body that is not JSON.
            Dim resp As LicenseResponse = Await ValidateLicenseAsync(key)
            ' The status comparison is case-sensitive, so only exactly "valid" passes.
            If resp IsNot Nothing AndAlso resp.status = "valid" Then
                ' The key is not rewritten because it was just read from the registry.
                SaveSettingValue("LastValidationUtc", DateTime.UtcNow.ToString("o"))
                SaveSettingValue("LastStatus", "valid")
                If Not String.IsNullOrWhiteSpace(resp.country) Then
                    SaveSettingValue("LastCountry", resp.country)
                End If
                Return True
            Else
                Dim msg As String

                ' A null response or status falls through to the generic message.
                Select Case If(resp?.status, "")
                    Case "invalid"
                        msg = "This licence key is invalid."
                    Case "machine_limit"
                        msg = "This licence has reached its machine limit."
                    Case "disabled"
                        msg = "This licence has been disabled."
                    Case "expired"
                        msg = "This licence has expired."
                    Case Else
                        msg = "Licence validation failed."
                End Select

                If owner IsNot Nothing Then
                    MessageBox.Show(owner,
                                    msg,
                                    "TalvaLin",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                Else
                    MessageBox.Show(msg,
                                    "TalvaLin",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                End If

                ' Offer them the opportunity to enter a new key (useful if typo)
                Using dlg As New frmLicense()
                    dlg.StartupMode = startupMode
                    ' The stored key is prefilled so the user can correct it rather than retype
                    ' it.
                    dlg.txtLicenseKey.Text = key

                    If owner IsNot Nothing Then
                        Return (dlg.ShowDialog(owner) = DialogResult.OK)
                    Else
                        Return (dlg.ShowDialog() = DialogResult.OK)
                    End If
                End Using
            End If
        Catch
            ' Hard network failure at startup: trust the last successful verification from a recent date
            Return IsWithinGracePeriod()
        End Try
    End Function

#End Region

#Region "Activation + Validation Request Helpers"

    ''' <summary>
    ''' Compatibility shim: previously used for activation; now simply revalidates the key.
    ''' </summary>
    Public Async Function ActivateLicenseAsync(licenseKey As String) As Task(Of LicenseResponse)
        ' This is the same request and response as ValidateLicenseAsync, and no state is saved
        ' here.
        Dim json As LicenseResponse = Await ValidateLicenseAsync(licenseKey)
        Return json
    End Function

    ''' <summary>
    ''' Permanent validation call throughout application usage (e.g. settings dialog).
    ''' Here we attach the machine fingerprint so the server can enforce the device limit.
    ''' </summary>
    Public Async Function ValidateLicenseAsync(licenseKey As String) As Task(Of LicenseResponse)
        ' The fingerprint goes with every validation, so the same key validated on another machine
        ' sends a different value.
        Dim fingerprint As String = GetMachineFingerprint()
        Dim url As String =
            "https://api.license-portal.example/validate?" &
            "key=" & Uri.EscapeDataString(licenseKey) &
            "&machine=" & Uri.EscapeDataString(fingerprint)

        Using http = New HttpClient()
            ' When the timeout passes, the call throws, and EnsureLicensedAsync treats that as
            ' offline.
            http.Timeout = TimeSpan.FromSeconds(10)

            Dim response = Await http.GetStringAsync(url)

            Dim json = JsonSerializer.Deserialize(Of LicenseResponse)(
                response,
                New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
            )

            Return json
        End Using
    End Function

#End Region

End Module
