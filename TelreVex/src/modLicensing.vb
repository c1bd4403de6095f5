' Loads and checks a signed license file from the application folder, then confirms the license
' with an online service and falls back to local records when that service can't be reached.
' ValidateLicense fills the shared license id and customer name. The online request and both local
' records use that license id, so ValidateLicense runs before them to give them a real one.
' CheckLicenseStatusAsync turns the server's answer into a final status. It writes a last-check
' timestamp on "active" and a blocked marker on "blocked", and reads both back on a connection
' error. The update-subscription expiry comes only from the online response.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Verifies and stores the local commercial license for TelreVex.
''' </summary>
Public NotInheritable Class LicenseManager
    ''' <summary>
    ''' Days before the subscription end during which ShouldShowUpdateReminder turns true.
    ''' </summary>
    Private Const fintUpdateReminderDays As Integer = 7
    ''' <summary>
    ''' Maximum age of the last successful online check that still allows offline use.
    ''' </summary>
    Private Const fintOfflineGraceDays As Integer = 7
    Private Shared _licensedTo As String = ""
    Private Shared _licenseId As String = ""
    ''' <summary>
    ''' Set only by the online check; cleared at the start of each online call and whenever that
    ''' call fails.
    ''' </summary>
    Private Shared _updateValidUntilUtc As DateTimeOffset? = Nothing

    Public Shared ReadOnly Property LicenseId As String
        Get
            Return _licenseId
        End Get
    End Property

    Public Shared ReadOnly Property LicensedTo As String
        Get
            Return _licensedTo
        End Get
    End Property

    Public Shared ReadOnly Property UpdateValidUntilUtc As DateTimeOffset?
        Get
            Return _updateValidUntilUtc
        End Get
    End Property

    Public Shared ReadOnly Property HasValidUpdateSubscription As Boolean
        Get
            ' Nothing counts as no subscription; the subscription is valid only strictly before
            ' its expiry.
            Return _updateValidUntilUtc.HasValue AndAlso DateTimeOffset.UtcNow < _updateValidUntilUtc.Value
        End Get
    End Property

    Public Shared ReadOnly Property UpdateSubscriptionDaysRemaining As Integer?
        Get
            If Not _updateValidUntilUtc.HasValue Then Return Nothing
            ' Rounds partial days up and clamps at zero. For example, 2.3 days left gives 3, and
            ' an expiry 12 hours ago gives Ceiling(-0.5), which is 0.
            Return CInt(Math.Max(0, Math.Ceiling((_updateValidUntilUtc.Value - DateTimeOffset.UtcNow).TotalDays)))
        End Get
    End Property

    Public Shared ReadOnly Property ShouldShowUpdateReminder As Boolean
        Get
            ' Also true once the subscription has expired. Any expiry at or before now plus 7 days
            ' qualifies, so an expiry 3 days ago still shows the reminder.
            Return _updateValidUntilUtc.HasValue AndAlso
                   _updateValidUntilUtc.Value <= DateTimeOffset.UtcNow.AddDays(fintUpdateReminderDays)
        End Get
    End Property

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when the file exists, the signature verifies against the embedded key, the
    ''' product matches, the license hasn't expired, and the hardware matches when binding is
    ''' required. Any exception, such as bad Base64 or JSON, yields False.
    ''' </summary>
    Public Shared Function ValidateLicense() As Boolean
        Try
            ' Reset first, so a failed call leaves no customer or id from an earlier success.
            _licensedTo = ""
            _licenseId = ""
            _updateValidUntilUtc = Nothing

            Dim licensePath As String = IO.Path.Combine(AppContext.BaseDirectory, "license.key")
            If Not IO.File.Exists(licensePath) Then Return False

            Dim publicKeyPath As String = IO.Path.Combine(AppContext.BaseDirectory, "telrevex_public.pem")

            Dim envelope As LicenseEnvelope = JsonSerializer.Deserialize(Of LicenseEnvelope)(IO.File.ReadAllText(licensePath, Encoding.UTF8))
            If envelope Is Nothing Then
                Return False
            End If

            Dim payloadBytes As Byte() = Convert.FromBase64String(envelope.PayloadBase64)
            Dim signatureBytes As Byte() = Convert.FromBase64String(envelope.SignatureBase64)

            Using rsa As RSA = RSA.Create()
                ' The key comes from the assembly resource through the BouncyCastle PemReader. If
                ' the PEM holds anything other than RSA key parameters, the cast throws and the
                ' method returns False.
                Dim lobjPem As New Org.BouncyCastle.OpenSsl.PemReader(New IO.StringReader(GetEmbeddedPublicKey()))
                rsa.ImportParameters(Org.BouncyCastle.Security.DotNetUtilities.ToRSAParameters(CType(lobjPem.ReadObject(), Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters)))

                ' The signature covers the exact payload bytes, and the payload is parsed only
                ' after this check passes.
                If Not rsa.VerifyData(payloadBytes, signatureBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                    Return False
                End If
            End Using

            Dim payload As LicensePayload = JsonSerializer.Deserialize(Of LicensePayload)(payloadBytes)
            If payload Is Nothing Then Return False
            If payload.Product <> "TelreVex" Then Return False

            ' A payload without ValidUntilUtc never expires.
            If payload.ValidUntilUtc.HasValue Then
                If DateTimeOffset.UtcNow > payload.ValidUntilUtc.Value Then Return False
            End If

            ' Any positive value turns on hardware binding: the "HardwareID" claim must equal the
            ' current fingerprint, ignoring case. Zero or a negative value skips the check.
            If payload.MinimumHardwareMatches > 0 Then
                Dim requiredHardwareId As String = Nothing
                If Not payload.HardwareClaims.TryGetValue("HardwareID", requiredHardwareId) Then
                    Return False
                End If
                If Not String.Equals(requiredHardwareId, HardwareFingerprint.GetHardwareID(), StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            End If

            ' Assigned only after every check has passed.
            _licensedTo = payload.Customer
            _licenseId = payload.LicenseId
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches by suffix, because manifest resource names carry a namespace prefix; the first match
    ''' wins. A missing resource throws, and ValidateLicense catches it and returns False.
    ''' </summary>
    Private Shared Function GetEmbeddedPublicKey() As String
        Dim assembly = GetType(LicenseManager).Assembly
        Dim resourceName As String = assembly.GetManifestResourceNames().
                                             FirstOrDefault(
                                                 Function(name)
                                                     Return name.EndsWith("telrevex_public.pem", StringComparison.OrdinalIgnoreCase)
                                                 End Function)

        If String.IsNullOrEmpty(resourceName) Then
            Throw New IO.FileNotFoundException("Embedded RSA public key not found.")
        End If

        Using stream As IO.Stream = assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New InvalidOperationException("Unable to load embedded RSA public key.")
            End If

            Using reader As New IO.StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Per-user local application data folder that holds both encrypted status records.
    ''' </summary>
    Private Shared ReadOnly _licenseCheckFolder As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TelreVex")
    Private Shared ReadOnly _licenseCheckFile As String =
        IO.Path.Combine(_licenseCheckFolder, "license_check.dat")
    Private Shared ReadOnly _licenseBlockedFile As String =
        IO.Path.Combine(_licenseCheckFolder, "license_blocked.dat")

    ''' <summary>
    ''' Writes "licenseId|HARDWAREID|timestamp" in round-trip format, encrypted with DPAPI for the
    ''' current Windows user. Errors are swallowed, so a failed write never changes the status
    ''' already decided.
    ''' </summary>
    Private Shared Sub SaveLastOnlineCheck()
        Try
            IO.Directory.CreateDirectory(_licenseCheckFolder)
            Dim data As String = $"{LicenseId}|{HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()}|{DateTimeOffset.UtcNow.ToString("O")}"
            Dim encrypted As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(data), Nothing, DataProtectionScope.CurrentUser)
            IO.File.WriteAllBytes(_licenseCheckFile, encrypted)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True only if the record decrypts, has exactly three fields, matches the current license id
    ''' and hardware id, and is between 0 and 7 days old. For example, a check 6.5 days ago passes
    ''' and one 7.1 days ago fails. A timestamp in the future gives a negative span and fails.
    ''' </summary>
    Private Shared Function IsOfflineGraceValid() As Boolean
        Try
            If Not IO.File.Exists(_licenseCheckFile) Then Return False
            Dim decrypted As Byte() = ProtectedData.Unprotect(IO.File.ReadAllBytes(_licenseCheckFile), Nothing, DataProtectionScope.CurrentUser)
            Dim parts As String() = Encoding.UTF8.GetString(decrypted).Split("|"c)
            If parts.Length <> 3 Then Return False
            If Not String.Equals(parts(0), LicenseId, StringComparison.Ordinal) Then Return False
            If Not String.Equals(parts(1), HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant(), StringComparison.OrdinalIgnoreCase) Then Return False
            ' RoundtripKind reads back the offset written by the "O" format.
            Dim lastCheck As DateTimeOffset = DateTimeOffset.Parse(parts(2), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
            Dim elapsed As TimeSpan = DateTimeOffset.UtcNow - lastCheck
            Return elapsed >= TimeSpan.Zero AndAlso elapsed <= TimeSpan.FromDays(fintOfflineGraceDays)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same layout as the last-check record but without a timestamp.
    ''' </summary>
    Private Shared Sub SaveLicenseBlocked()
        Try
            IO.Directory.CreateDirectory(_licenseCheckFolder)
            Dim data As String = $"{LicenseId}|{HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()}"
            Dim encrypted As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(data), Nothing, DataProtectionScope.CurrentUser)
            IO.File.WriteAllBytes(_licenseBlockedFile, encrypted)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A missing file means not blocked, and a record for another license or machine also means not
    ''' blocked. A file that can't be read or decrypted counts as blocked.
    ''' </summary>
    Private Shared Function IsLicenseBlockedLocally() As Boolean
        Try
            If Not IO.File.Exists(_licenseBlockedFile) Then Return False
            Dim decrypted As Byte() = ProtectedData.Unprotect(IO.File.ReadAllBytes(_licenseBlockedFile), Nothing, DataProtectionScope.CurrentUser)
            Dim expectedData As String = $"{LicenseId}|{HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()}"
            Return String.Equals(Encoding.UTF8.GetString(decrypted), expectedData, StringComparison.Ordinal)
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Posts the hardware id and license id as JSON with a 10-second timeout and returns the
    ''' server's "status" text unchanged. A non-success HTTP code or any exception, such as a
    ''' timeout, a non-JSON body or a missing status, becomes "connection_error".
    ''' </summary>
    Public Shared Async Function ValidateLicenseOnlineAsync() As Task(Of String)
        Try
            _updateValidUntilUtc = Nothing
            ' Trimmed and upper-cased, the same form used in the local records.
            Dim hardwareId As String = HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()
            Dim jsonBody As String = JsonSerializer.Serialize(New With {.hardwareId = hardwareId, .licenseId = LicenseId})
            Using httpClient As New HttpClient()
                httpClient.Timeout = TimeSpan.FromSeconds(10)
                Using content As New StringContent(jsonBody, Encoding.UTF8, "application/json")
                    ' Uses the built-in endpoint when Config is Nothing or the lookup yields
                    ' Nothing.
                    Using response As HttpResponseMessage = Await httpClient.PostAsync(If(frmMain.Config?("LicenseCheckUrl"), "https://license.example/api/license_check.php"), content)
                        Dim responseString As String = Await response.Content.ReadAsStringAsync()
                        If Not response.IsSuccessStatusCode Then Return "connection_error"
                        Using responseJson As JsonDocument = JsonDocument.Parse(responseString)
                            Dim root As JsonElement = responseJson.RootElement
                            ' A JSON null gives Nothing, which CheckLicenseStatusAsync treats as
                            ' "invalid_response".
                            Dim status As String = root.GetProperty("status").GetString()
                            If status = "active" Then
                                Dim subscriptionProperty As JsonElement
                                Dim subscriptionValidUntilUtc As DateTimeOffset
                                ' The expiry is kept only for "active" and only when it is a
                                ' string that parses as a date-time offset.
                                If root.TryGetProperty("updateValidUntilUtc", subscriptionProperty) AndAlso
                                   subscriptionProperty.ValueKind = JsonValueKind.String AndAlso
                                   subscriptionProperty.TryGetDateTimeOffset(subscriptionValidUntilUtc) Then
                                    _updateValidUntilUtc = subscriptionValidUntilUtc.ToUniversalTime()
                                    WriteLog("[UPDATE SUBSCRIPTION] Valid until UTC: " & _updateValidUntilUtc.Value.ToString("O"))
                                Else
                                    WriteLog("[UPDATE SUBSCRIPTION] Expiration date unavailable.")
                                End If
                            End If
                            Return status
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            _updateValidUntilUtc = Nothing
            WriteLog("[LICENSE] Online check failed: " & ex.Message)
            Return "connection_error"
        End Try
    End Function

    ''' <summary>
    ''' A local blocked marker outranks the offline grace period, because it is checked first. If a
    ''' stale marker can't be deleted on "active", the result is "blocked", so an active result
    ''' never coexists with a leftover marker.
    ''' </summary>
    Public Shared Async Function CheckLicenseStatusAsync() As Task(Of String)
        Dim status As String = Await ValidateLicenseOnlineAsync()
        Select Case status
            Case "active"
                If IO.File.Exists(_licenseBlockedFile) Then
                    Try
                        IO.File.Delete(_licenseBlockedFile)
                    Catch ex As Exception
                        _updateValidUntilUtc = Nothing
                        Return "blocked"
                    End Try
                End If
                SaveLastOnlineCheck()
                Return "active"
            Case "blocked"
                SaveLicenseBlocked()
                Return "blocked"
            Case "connection_error"
                If IsLicenseBlockedLocally() Then Return "blocked"
                If IsOfflineGraceValid() Then Return "offline_grace"
                Return "offline_expired"
            ' Returned unchanged without touching either local record.
            Case "license_mismatch", "not_found", "inactive"
                Return status
            ' Any unknown or Nothing status is reported as "invalid_response" and nothing is
            ' written.
            Case Else
                Return "invalid_response"
        End Select
    End Function

End Class
''' <summary>
''' Signed license envelope stored as license.key beside the executable.
''' </summary>
Public Class LicenseEnvelope
    ''' <summary>
    ''' Base64 text of the signed payload bytes and of their RSA SHA-256 PKCS#1 signature.
    ''' </summary>
    Public Property PayloadBase64 As String = ""
    Public Property SignatureBase64 As String = ""
End Class

''' <summary>
''' Signed license content. Only Product is mandatory.
''' </summary>
Public Class LicensePayload
    ''' <summary>
    ''' Must equal "TelreVex" or validation fails.
    ''' </summary>
    Public Property Product As String = ""
    Public Property Customer As String = ""
    Public Property LicenseId As String = ""
    Public Property Edition As String = ""
    ''' <summary>
    ''' Nothing means the license never expires.
    ''' </summary>
    Public Property ValidUntilUtc As DateTimeOffset?
    Public Property UpdatesUntilUtc As DateTimeOffset?
    ''' <summary>
    ''' Used only as an on/off switch for hardware binding, not as a count.
    ''' </summary>
    Public Property MinimumHardwareMatches As Integer
    ''' <summary>
    ''' Only the "HardwareID" key is consulted during validation.
    ''' </summary>
    Public Property HardwareClaims As New Dictionary(Of String, String)
End Class

''' <summary>
''' Central commercial pricing configuration for TelreVex.
''' Keep checkout amounts, UI display and support communication aligned.
''' </summary>
Public Module LicensePricing
    Public Const Currency As String = "USD"
    Public Const CurrencySymbol As String = "$"

    ''' <summary>
    ''' Decimal literals keep prices exact, with no binary floating-point rounding.
    ''' </summary>
    Public Const LicensePrice As Decimal = 16.99D

    ''' <summary>
    ''' One year of future updates.
    ''' </summary>
    Public Const UpdateRenewalPrice As Decimal = 9.99D
End Module
