' Loads, checks and writes the per-user JSON settings, and keeps the trial start in a
' DPAPI-protected copy that decides whether loaded settings are kept. At startup,
' LoadOrCreateDefaults reads the file and rejects missing, corrupt or incomplete content, then
' decrypts UserPreferences. Any failure replaces everything with fresh defaults, writes them, and
' reports why in a LoadResult. CreateDefaultsWithInstallStamp writes defaults that carry a given
' installation stamp. SaveRuntimeSettings copies live window and manager state onto the loaded
' settings without touching the trial fields. File writes swallow their errors, so a failed save
' is silent.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Single authority for loading/validating/saving MouseEyesJSONStructure.
''' Enforces existence, integrity, and strict trial tamper resistance.
''' </summary>
Public NotInheritable Class MouseEyesSettingsRepository

    ''' <summary>
    ''' Extra entropy passed to both Protect and Unprotect. The two must match, so changing these
    ''' bytes makes every stored UserPreferences fail to decrypt and forces a reset on the next
    ''' load.
    ''' </summary>
    Private Shared ReadOnly TRIAL_ENTROPY As Byte() =
        Encoding.UTF8.GetBytes("MouseEyesTrialV1")

    ''' <summary>
    ''' Shared by reading and writing: property names match case-insensitively on load, and output
    ''' is indented with null properties left out on save.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True,
        .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
        .PropertyNameCaseInsensitive = True
    }

    ''' <summary>
    ''' The private constructor keeps the class to its shared members.
    ''' </summary>
    Private Sub New()
        ' Prevent instantiation
    End Sub

    ''' <summary>
    ''' Call this during installation only.
    ''' Guarantees defaults exist and are consistent with ProgramData stamp.
    ''' </summary>
    Public Shared Sub CreateDefaultsWithInstallStamp(programDataStamp As String)
        ' A blank or missing stamp writes nothing, which leaves any existing settings file as it
        ' is.
        If String.IsNullOrWhiteSpace(programDataStamp) Then Return

        Dim settings = CreateDefaultSettings()
        ' Replaces the stamp that CreateDefaultSettings read from the ProgramData file with the
        ' caller's trimmed value.
        settings.InstallationStamp = programDataStamp.Trim()

        ' Overwrites any existing settings file, so earlier user settings and the earlier trial
        ' start are replaced.
        Persist(settings)
    End Sub

    ''' <summary>
    ''' Call at startup.
    ''' Guarantees a validated MouseEyesJSONStructure or resets to defaults.
    ''' </summary>
    Public Shared Function LoadOrCreateDefaults() As LoadResult
        ' TrialStartUtc is MinValue only until a return path sets it, and every path below assigns
        ' it.
        Dim result As New LoadResult() With {
            .Settings = Nothing,
            .TrialStartUtc = DateTime.MinValue,
            .WasReset = False,
            .Reason = ""
        }
        Dim settings As MouseEyesJSONStructure = Nothing

        ' ---- 1. Attempt load ----
        If File.Exists(MouseEyesPaths.SettingsFilePath) Then
            Try
                Dim json = File.ReadAllText(MouseEyesPaths.SettingsFilePath)
                settings = JsonSerializer.Deserialize(Of MouseEyesJSONStructure)(json, JsonOptions)
            Catch ex As Exception
                settings = Nothing
                result.WasReset = True
                result.Reason = "Settings file corrupt."
            End Try
        Else
            result.WasReset = True
            result.Reason = "Settings file not found."
        End If

        ' ---- 2. Validate structure ----
        If settings Is Nothing OrElse SettingsAreUntrusted(settings) Then
            result.WasReset = True
            If String.IsNullOrWhiteSpace(result.Reason) Then
                result.Reason = "Settings missing or untrusted."
            End If

            settings = CreateDefaultSettings()
            Persist(settings)

            result.Settings = settings
            ' Defaults always carry TrialStartUtc, so the fallback to the current time is not
            ' reached and the reported start is the moment the defaults were built.
            result.TrialStartUtc = settings.TrialStartUtc.GetValueOrDefault(DateTime.UtcNow)
            Return result
        End If

        ' ---- 3. Decrypt & validate trial date ----
        Dim decrypted As DateTime = Nothing
        ' The decrypted date replaces the plain TrialStartUtc, so editing the plain field in the
        ' file changes nothing as long as it stays present and not MinValue.
        If TryUnprotectTrialStartUtc(settings.UserPreferences, decrypted) Then
            settings.TrialStartUtc = decrypted
            result.Settings = settings
            result.TrialStartUtc = decrypted
            Return result
        End If

        ' ---- 4. Trial tampering detected → hard reset ----
        result.WasReset = True
        result.Reason = "UserPreferences invalid or tampered."

        settings = CreateDefaultSettings()
        Persist(settings)

        result.Settings = settings
        result.TrialStartUtc = settings.TrialStartUtc.GetValueOrDefault(DateTime.UtcNow)
        Return result
    End Function


    ''' <summary>
    ''' Returns no status. Any failure, including an unwritable folder, is swallowed, so runtime
    ''' saving cannot raise.
    ''' </summary>
    Private Shared Sub Save(settings As MouseEyesJSONStructure)
        Try
            Dim directoryPath = IO.Path.GetDirectoryName(MouseEyesPaths.SettingsFilePath)
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            Dim options As New JsonSerializerOptions With {
            .WriteIndented = True,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
        }

            ' Serializes with the shared JsonOptions, so null fields such as cleared taskbar
            ' placement are left out of the file.
            Dim json = JsonSerializer.Serialize(settings, JsonOptions)
            File.WriteAllText(MouseEyesPaths.SettingsFilePath, json)
        Catch
            ' Silent by design – never block startup or shutdown
        End Try
    End Sub

    ''' <summary>
    ''' Saves changes that can happen while the app is running.
    ''' - Keeps trust anchors intact (TrialStartUtc, UserPreferences, InstallationStamp)
    ''' - Ensures version always matches the running executable.
    ''' </summary>
    Public Shared Sub SaveRuntimeSettings(manager As MouseEyesManager, form As ProfileCanvasFormAbstract)
        ' With no form there is nothing to read position, size or profile from, so the save is
        ' skipped.
        If manager Is Nothing OrElse form Is Nothing OrElse form.IsDisposed Then Return

        ' Edits the manager's live settings object in place. Fields not assigned below, such as
        ' TrialStartUtc, UserPreferences, InstallationStamp and HasSeenFirstRunExperience, are
        ' written back unchanged.
        Dim settings = manager.Settings
        If settings Is Nothing Then
            ' This fallback may itself reset and persist defaults before the runtime values are
            ' applied.
            settings = LoadOrCreateDefaults().Settings
        End If
        If settings Is Nothing Then Return

        ' ---- Force version tracking ----
        Dim exeVersion = Assembly.GetExecutingAssembly().GetName().Version
        settings.Version = $"{exeVersion.Major}.{exeVersion.Minor}.{exeVersion.Build}"

        ' ---- Runtime / UI state ----
        settings.MouseTimerInterval = manager.MouseTimer.Interval
        settings.TopMostRefreshTimerInterval = manager.TopMostRefreshTimer.Interval
        settings.AllowedOnTaskbar = manager.AllowedOnTaskbar
        settings.alwaysOnTop = manager.AlwaysOnTop
        settings.FormLocation = form.Location
        settings.FormSize = form.Size
        ' With no current profile, LastProfileID becomes null and is omitted from the file.
        settings.LastProfileID = form.CurrentProfile?.Id
        settings.HotkeyJumpToCenter = manager.hotkeyJumpToCenter
        settings.HotkeyFlashMouse = manager.hotKeyFlashMouse
        settings.ShowSplashAtStartup = manager.ShowSplashAtStartup
        settings.RunAtWindowsStartup = manager.RunAtWindowsStartup

        ' Forms of any other type leave the saved taskbar placement fields as they were.
        Dim mef = TryCast(form, MouseEyesForm)
        If mef IsNot Nothing Then
            Dim intent = TaskbarPlacementManager.GetIntentSnapshot(mef)
            ' Only the OverTaskbar mode is remembered. Any other mode clears all three fields, so
            ' the next load sees no taskbar placement.
            If intent IsNot Nothing AndAlso intent.Mode = TaskbarPlacementManager.PlacementMode.OverTaskbar Then
                settings.TaskbarPlacementMode = CInt(intent.Mode)
                settings.TaskbarPlacementEdge = CInt(intent.DockEdge)
                settings.TaskbarPlacementOffsetAlongEdgePercent = intent.OffsetAlongEdgePercent
            Else
                settings.TaskbarPlacementMode = Nothing
                settings.TaskbarPlacementEdge = Nothing
                settings.TaskbarPlacementOffsetAlongEdgePercent = Nothing
            End If
        End If

        ' Debug mode (only stamp if enabled)
        If manager.DebugWindowFiltering > 0 Then
            settings.DebugWindowFiltering = manager.DebugWindowFiltering
        Else
            settings.DebugWindowFiltering = Nothing
        End If


        Save(settings)
    End Sub

    ' ============================================================
    ' Trial Protection
    ' ============================================================

    Public Shared Function ProtectTrialStartUtc(trialStartUtc As DateTime) As String
        ' The round-trip format keeps the ticks and the UTC kind, so the parse in
        ' TryUnprotectTrialStartUtc gets back the same instant.
        Dim normalized = trialStartUtc.ToString("O", CultureInfo.InvariantCulture)
        ' DPAPI with CurrentUser scope means only the same Windows user account can decrypt. A
        ' settings file copied to another user therefore fails the decrypt step of loading.
        Dim cipher = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(normalized),
            TRIAL_ENTROPY,
            DataProtectionScope.CurrentUser
        )
        Return Convert.ToBase64String(cipher)
    End Function
    Public Shared Function TryUnprotectTrialStartUtc(
    protectedBase64 As String,
    ByRef trialStartUtc As DateTime
) As Boolean

        ' The output stays at DateTime's default whenever False is returned.
        trialStartUtc = Nothing
        If String.IsNullOrWhiteSpace(protectedBase64) Then Return False

        Try
            Dim rawBytes As Byte() = ProtectedData.Unprotect(
            Convert.FromBase64String(protectedBase64),
            TRIAL_ENTROPY,
            DataProtectionScope.CurrentUser
        )

            Dim normalized As String = Encoding.UTF8.GetString(rawBytes)

            ' RoundtripKind keeps the Kind recorded by the O format instead of converting to local
            ' time.
            trialStartUtc = DateTime.Parse(
            normalized,
            CultureInfo.InvariantCulture,
            DateTimeStyles.RoundtripKind
        )
            ' Reject the forbidden date (not the state)
            Return (trialStartUtc <> DateTime.MinValue)

        Catch
            ' Base64, decryption and parse failures all end here as False rather than as an
            ' exception.
            Return False
        End Try
    End Function


    ' ============================================================
    ' Internal Validation
    ' ============================================================
    Private Shared Function SettingsAreUntrusted(settings As MouseEyesJSONStructure) As Boolean
        ' Checks only that the trial fields and version are present. Whether UserPreferences
        ' decrypts is tested separately in LoadOrCreateDefaults.
        If settings Is Nothing Then Return True
        If String.IsNullOrWhiteSpace(settings.UserPreferences) Then Return True
        If Not settings.TrialStartUtc.HasValue Then Return True
        If settings.TrialStartUtc.Value = DateTime.MinValue Then Return True
        If String.IsNullOrWhiteSpace(settings.Version) Then Return True
        Return False
    End Function


    Private Shared Function CreateDefaultSettings() As MouseEyesJSONStructure
        ' One timestamp feeds both the plain and the protected trial start, so they agree.
        ' InstallationStamp comes out blank when the ProgramData stamp file is absent or
        ' unreadable.
        Dim nowUtc As DateTime = DateTime.UtcNow

        Dim settings = New MouseEyesJSONStructure With {
        .MouseTimerInterval = 100,
        .TopMostRefreshTimerInterval = 3000,
        .AllowedOnTaskbar = True,
        .alwaysOnTop = True,
        .FormLocation = Point.Empty,
        .FormSize = Size.Empty,
        .Version = GetType(MouseEyesSettingsRepository).Assembly.GetName().Version.ToString(),
        .LastProfileID = "two_eyes",
        .HotkeyJumpToCenter = 0,
        .HotkeyFlashMouse = 0,
        .TrialStartUtc = nowUtc,
        .UserPreferences = ProtectTrialStartUtc(nowUtc),
        .ShowSplashAtStartup = True,
        .RunAtWindowsStartup = False,
        .InstallationStamp = TryReadProgramDataStampOrBlank(),
        .HasSeenFirstRunExperience = False
    }

        Return settings
    End Function

    ''' <summary>
    ''' Any read error, including denied access, yields a blank string rather than failing default
    ''' creation.
    ''' </summary>
    Private Shared Function TryReadProgramDataStampOrBlank() As String
        Try
            Dim stampPath = MouseEyesPaths.ProgramDataInstallationStampPath
            If File.Exists(stampPath) Then
                Return File.ReadAllText(stampPath, Encoding.UTF8).Trim()
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same write path as Save. Failures are swallowed, so if nothing is written, the next
    ''' load may again find no valid file and reset.
    ''' </summary>
    Private Shared Sub Persist(settings As MouseEyesJSONStructure)
        Try
            Dim directoryPath = Path.GetDirectoryName(MouseEyesPaths.SettingsFilePath)
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            Dim options As New JsonSerializerOptions With {
            .WriteIndented = True,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
        }

            Dim json = JsonSerializer.Serialize(settings, JsonOptions)
            File.WriteAllText(MouseEyesPaths.SettingsFilePath, json)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Outcome of LoadOrCreateDefaults. Reason is empty unless WasReset is true.
    ''' </summary>
    Public Class LoadResult
        Public Property Settings As MouseEyesJSONStructure
        Public Property TrialStartUtc As DateTime
        Public Property WasReset As Boolean
        Public Property Reason As String
    End Class

End Class
