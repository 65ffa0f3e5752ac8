Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Singleton license manager for MouseEyes.
''' Owns trial logic and "installed license" validation, and exposes
''' an effective state for the rest of the app (Licensed / Trial / Expired).
''' </summary>
Public NotInheritable Class LicenseManager

    '--- Singleton Instance ---
    Private Shared ReadOnly _instance As New LicenseManager()

    ''' <summary>
    ''' All state lives on this one instance, so every caller sees the result of the latest
    ''' Refresh.
    ''' </summary>
    Public Shared ReadOnly Property Instance As LicenseManager
        Get
            Return _instance
        End Get
    End Property

    '--- Trial State (computed on Refresh) ---
    Private _trialStartUtc As DateTime = DateTime.MinValue
    Private _trialEndUtc As DateTime = DateTime.MinValue
    Private _trialDaysRemaining As Integer = 0
    Private _trialIsActive As Boolean = False

    Public ReadOnly Property TrialStartUtc As DateTime
        Get
            Return _trialStartUtc
        End Get
    End Property

    Public ReadOnly Property TrialEndUtc As DateTime
        Get
            Return _trialEndUtc
        End Get
    End Property

    Public ReadOnly Property TrialDaysRemaining As Integer
        Get
            Return _trialDaysRemaining
        End Get
    End Property

    Public ReadOnly Property TrialIsActive As Boolean
        Get
            Return _trialIsActive
        End Get
    End Property

    '--- Effective State (what rest of app uses) ---
    Private _effectiveState As LicenseEffectiveState = LicenseEffectiveState.Expired

    Public ReadOnly Property EffectiveState As LicenseEffectiveState
        Get
            Return _effectiveState
        End Get
    End Property

    '--- Cached validation state (license file) ---
    Private _state As New LicenseState()
    ''' <summary>
    ''' Set only after the first Refresh returns.
    ''' </summary>
    Private _startupInitialized As Boolean = False

    Public ReadOnly Property State As LicenseState
        Get
            Return _state
        End Get
    End Property

    '--- Internal helpers ---
    Private ReadOnly _jsonOptions As JsonSerializerOptions = New JsonSerializerOptions() With {
    .PropertyNameCaseInsensitive = True
}

    Private Sub New()
        ' No eager file access here; lazy via paths.
    End Sub

    Private ReadOnly Property ProgramDataLicensePath As String
        Get
            Return MouseEyesPaths.ProgramDataLicensePath
        End Get
    End Property

    Private ReadOnly Property PublicCertPath As String
        Get
            Return MouseEyesPaths.PublicCertPath
        End Get
    End Property

    ''' <summary>
    ''' Recompute trial state and validate the installed license (if any),
    ''' then derive EffectiveState.
    '''
    ''' Settings file is the authority for the *trial anchor timestamp*;
    ''' Licensing owns interpreting that anchor + license file.
    ''' </summary>
    Public Sub Refresh()
        ' Prime the trial anchor from settings (lazy; avoids forcing disk I/O until needed).
        EnsureTrialAnchorLoaded()

        ' Validate the installed license (if any)
        _state = ValidateInstalledLicense()

        ' Derive effective state (Licensed / Trial / Expired)
        RecomputeEffectiveState()
    End Sub

    ''' <summary>
    ''' One-time startup initialization for logging/diagnostics and other early-run paths.
    ''' Safe to call from multiple places.
    ''' </summary>
    Public Sub InitializeStateOnceAtStartup()
        ' If Refresh throws, the flag stays False and the next call tries again.
        If _startupInitialized Then Return
        Refresh()
        _startupInitialized = True
    End Sub

    ''' <summary>
    ''' Install a license file into ProgramData and refresh state.
    ''' Returns the refreshed state.
    ''' </summary>
    Public Function InstallLicenseFile(sourcePath As String) As LicenseState
        ' A blank or missing source still refreshes, so callers always get current state
        ' rather than a stale snapshot.
        If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then
            Refresh()
            Return _state
        End If

        Dim dest As String = Me.ProgramDataLicensePath
        Try
            Dim dir As String = Path.GetDirectoryName(dest)
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            ' Overwrite replaces any earlier license. A failed copy leaves the previous file
            ' as it was.
            File.Copy(sourcePath, dest, overwrite:=True)
        Catch ex As Exception
            ' The failure is shown to the user, not thrown. The Refresh below then reports
            ' whichever license is already installed.
            Trace.WriteLine($"[ME][License] Install failed: {ex.Message}")
            MessageBox.Show(
"MouseEyes could not install the license in " & vbCrLf & dest &
vbCrLf & vbCrLf &
"Try running MouseEyes once as Administrator, or adjust the folder permissions." & vbCrLf &
"Details: " & ex.Message,
"License Install Failed",
MessageBoxButtons.OK,
MessageBoxIcon.Error)
        End Try

        Refresh()
        Return _state
    End Function

    ''' <summary>
    ''' Ensure the trial anchor timestamp is loaded, without eagerly forcing
    ''' early disk I/O (useful during early startup / first-run experiences).
    ''' </summary>
    Private Sub EnsureTrialAnchorLoaded()
        ' MinValue means "not loaded yet". Once set, later Refresh calls keep the same anchor
        ' and never reread settings.
        If _trialStartUtc <> DateTime.MinValue Then Return

        ' Prefer the in-memory settings if already loaded.
        Dim s As MouseEyesJSONStructure = MouseEyesManager.Instance.Settings
        If s IsNot Nothing Then
            ' Uses the already-loaded settings first, to avoid a second load.
            _trialStartUtc = s.TrialStartUtc.Value
        Else
            Dim result = MouseEyesSettingsRepository.LoadOrCreateDefaults()
            _trialStartUtc = result.TrialStartUtc
        End If
    End Sub

    ''' <summary>
    ''' Trial logic + license validation combined:
    ''' - If a valid license is installed, trial doesn't matter.
    ''' - If the installed license is expired, trial is ignored (we expose a diagnostic).
    ''' - If no valid license is installed, use the 30-day trial to determine Trial vs Expired.
    ''' </summary>
    Private Sub RecomputeEffectiveState()
        ' 1) Compute trial state from the anchor
        Dim nowUtc As DateTime = DateTime.UtcNow
        Dim isActive As Boolean = False
        Dim endUtc As DateTime = DateTime.MinValue
        Dim daysRemaining As Integer = 0
        ' May also set _trialStartUtc when the anchor is still MinValue.
        ComputeTrialWindow(nowUtc, _trialStartUtc, isActive, endUtc, daysRemaining)

        _trialEndUtc = endUtc
        ' _trialIsActive is set per branch below, because a Valid or Expired license hides an
        ' open trial.
        _trialDaysRemaining = daysRemaining

        ' Reset diagnostic message
        Me._trialSuppressedReason = ""

        ' 2) Decide effective state based on install license + trial
        Select Case _state.Status
            ' A valid license overrides the trial. The reason text is set only when the trial
            ' would otherwise have been active.
            Case LicenseValidationStatus.Valid
                _effectiveState = LicenseEffectiveState.Licensed
                _trialIsActive = False
                If isActive Then
                    Me._trialSuppressedReason =
            "Trial exists but is not applicable because a valid license is installed."
                End If

            ' An expired license blocks falling back to the trial, even while the trial window
            ' is still open.
            Case LicenseValidationStatus.Expired
                _effectiveState = LicenseEffectiveState.Expired
                _trialIsActive = False
                If isActive Then
                    Me._trialSuppressedReason =
            "Trial exists but is not applicable because an expired license was installed."
                End If

            ' This covers every other status, including not-yet-effective licenses, which is
            ' why those can still run on the trial.
            Case Else
                ' No valid license installed (Unlicensed / NotYetEffective / WrongProduct / InvalidSignature / Malformed).
                ' Trial only matters when there isn't a currently-valid license.
                If isActive Then
                    _effectiveState = LicenseEffectiveState.Trial
                    _trialIsActive = True
                Else
                    _effectiveState = LicenseEffectiveState.Expired
                    _trialIsActive = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Computes the 30-day trial window from the trial anchor timestamp.
    ''' </summary>
    Private Sub ComputeTrialWindow(
nowUtc As DateTime,
ByVal startUtc As DateTime,
ByRef isActive As Boolean,
ByRef endUtc As DateTime,
ByRef daysRemaining As Integer)

        ' A missing anchor starts the trial now and stores it, so later calls in this run
        ' measure from the same moment.
        If startUtc = DateTime.MinValue Then
            startUtc = nowUtc
            _trialStartUtc = startUtc
        End If

        ' CInt rounds to the nearest integer, ties to even. For example, 10.6 days gives 11
        ' elapsed and 19 remaining; 30.4 days gives 30, still active with 0 remaining; 30.6
        ' days gives 31, so the trial has ended.
        Dim elapsedDays As Integer = CInt((nowUtc - startUtc).TotalDays)

        ' A 30 Day Trial
        isActive = (elapsedDays <= 30)
        ' Exactly 30 days after the anchor.
        endUtc = startUtc.AddDays(30)

        If isActive Then
            daysRemaining = Math.Max(0, 30 - elapsedDays)
        Else
            daysRemaining = 0
        End If
    End Sub

    ''' <summary>
    ''' License-file verification: reads the installed license from ProgramData,
    ''' verifies signature against the public certificate, and produce a LicenseState.
    ''' NOTE: Does NOT incorporate the trial timeline.
    ''' </summary>
    Private Function ValidateInstalledLicense() As LicenseState
        ' Starts as Unlicensed with no file, so every early return below yields a complete
        ' snapshot.
        Dim licState As New LicenseState() With {
            .Status = LicenseValidationStatus.Unlicensed,
            .InstalledLicensePath = ProgramDataLicensePath,
            .LicenseFilePresent = False,
            .NotYetEffective = False
        }

        ' An absent file is Unlicensed, not Malformed.
        If Not File.Exists(ProgramDataLicensePath) Then
            Return licState
        End If

        licState.LicenseFilePresent = True
        Dim jsonText As String = Nothing

        Try
            jsonText = File.ReadAllText(ProgramDataLicensePath, Encoding.UTF8)
        Catch ex As Exception
            Trace.WriteLine($"[ME][License] Read license failed: {ex.Message}")
            ' Unreadable and unparsable files are both reported as Malformed.
            licState.Status = LicenseValidationStatus.Malformed
            licState.Payload = Nothing
            Return licState
        End Try

        Dim licenseFile As SignedLicenseFile = Nothing
        Try
            licenseFile = JsonSerializer.Deserialize(Of SignedLicenseFile)(jsonText, _jsonOptions)
        Catch ex As Exception
            Trace.WriteLine($"[ME][License] Parse license failed: {ex.Message}")
            licState.Status = LicenseValidationStatus.Malformed
            licState.Payload = Nothing
            Return licState
        End Try

        If licenseFile Is Nothing OrElse
       String.IsNullOrWhiteSpace(licenseFile.PayloadJson) OrElse
       String.IsNullOrWhiteSpace(licenseFile.SignatureBase64) Then
            licState.Status = LicenseValidationStatus.Malformed
            Return licState
        End If

        Dim payload As LicensePayload = Nothing
        Try
            payload = JsonSerializer.Deserialize(Of LicensePayload)(licenseFile.PayloadJson, _jsonOptions)
        Catch ex As Exception
            Trace.WriteLine($"[ME][License] Parse payload failed: {ex.Message}")
            licState.Status = LicenseValidationStatus.Malformed
            licState.Payload = Nothing
            Return licState
        End Try

        ' Each failure branch below clears this again, so Payload survives only for Valid,
        ' Expired and not-yet-effective results.
        licState.Payload = payload

        ' 1) Wrong product check
        If payload Is Nothing OrElse
       Not String.Equals(payload.Product, "MouseEyes", StringComparison.OrdinalIgnoreCase) Then
            ' Product is checked before the signature, so a file naming another product
            ' reports WrongProduct even if its signature would also fail.
            licState.Payload = Nothing
            licState.Status = LicenseValidationStatus.WrongProduct
            Return licState
        End If

        ' 2) Signature check
        If Not VerifySignatureUtf8(licenseFile.PayloadJson, licenseFile.SignatureBase64) Then
            ' The signature covers the exact PayloadJson text. The payload fields used below
            ' only count once this check passes.
            licState.Payload = Nothing
            licState.Status = LicenseValidationStatus.InvalidSignature
            Return licState
        End If

        ' At this point we have a cryptographically valid payload.
        ' 3) Lifetime license: always valid (ignore dates)
        If payload.LicenseKind = LicenseKind.Lifetime Then
            ' Lifetime licenses skip EffectiveStartUtc and ExpiresUtc entirely.
            licState.Status = LicenseValidationStatus.Valid
            Return licState
        End If

        ' 4) Other licenses: check dates
        Dim nowUtc As DateTime = DateTime.UtcNow

        ' Effective range
        If nowUtc < payload.EffectiveStartUtc Then
            ' A future start maps to Unlicensed plus the NotYetEffective flag, which lets the
            ' trial still apply.
            licState.Status = LicenseValidationStatus.Unlicensed
            licState.NotYetEffective = True
            Return licState
        End If

        If payload.LicenseKind = LicenseKind.Yearly Then
            ' Only Yearly licenses expire. A Yearly license with no ExpiresUtc never expires,
            ' and the exact expiry instant still counts as valid.
            If payload.ExpiresUtc.HasValue AndAlso nowUtc > payload.ExpiresUtc.Value Then
                licState.Status = LicenseValidationStatus.Expired
                Return licState
            End If
        End If

        ' Any other kind past its start date is Valid whatever its ExpiresUtc holds.
        licState.Status = LicenseValidationStatus.Valid
        Return licState
    End Function

    ''' <summary>
    ''' Verify RSA-SHA256 signature on the *UTF8 bytes* of payloadJson.
    ''' </summary>
    Private Function VerifySignatureUtf8(payloadJson As String, signatureBase64 As String) As Boolean
        Try
            ' Without the certificate, every license ends up as InvalidSignature.
            If Not File.Exists(PublicCertPath) Then
                Trace.WriteLine("[ME][License] Missing public cert: " & MouseEyesPaths.PublicCertPath)
                Return False
            End If

            Dim certBytes() As Byte = File.ReadAllBytes(PublicCertPath)

            Using rsaKey As RSA = New X509Certificate2(certBytes).GetRSAPublicKey()
                ' A certificate without an RSA key fails verification instead of throwing.
                If rsaKey Is Nothing Then
                    Return False
                End If

                Dim dataBytes() As Byte = Encoding.UTF8.GetBytes(payloadJson)
                ' Bad Base64 throws FormatException, which the Catch below turns into False.
                Dim sigBytes() As Byte = Convert.FromBase64String(signatureBase64)

                ' PKCS#1 v1.5 padding with SHA-256 over the UTF-8 bytes. The payload must be
                ' the original signed text, because re-serializing it could change the bytes.
                Return rsaKey.VerifyData(
                dataBytes,
                sigBytes,
                HashAlgorithmName.SHA256,
                RSASignaturePadding.Pkcs1)
            End Using

        Catch ex As Exception
            Trace.WriteLine($"[ME][License] Verify failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Set by RecomputeEffectiveState. Stays empty unless an open trial is hidden by a Valid or
    ''' Expired license.
    ''' </summary>
    Public ReadOnly Property TrialSuppressedReason As String = ""

End Class
