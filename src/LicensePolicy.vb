''' <summary>
''' Shared gate functions only. All four features currently follow the same entitlement rule.
''' </summary>
Public NotInheritable Class LicensePolicy

    Private Sub New()
        ' Static helper - no instances.
    End Sub

    ''' <summary>
    ''' Trial OR Licensed is “Pro”.
    ''' </summary>
    Public Shared Function HasFullEntitlement(eff As LicenseEffectiveState) As Boolean
        ' Expired is the only state without full entitlement.
        Return eff = LicenseEffectiveState.Licensed OrElse
           eff = LicenseEffectiveState.Trial
    End Function

    ' --- MULTIPLE WINDOWS POLICY ---
    Public Shared Function CanOpenMultipleWindows(eff As LicenseEffectiveState) As Boolean
        Return HasFullEntitlement(eff)
    End Function

    ' --- PROFILE STORAGE/USAGE POLICY ---
    Public Shared Function CanUseCustomProfiles(eff As LicenseEffectiveState) As Boolean
        Return HasFullEntitlement(eff)
    End Function

    ' --- PROFILE LIBRARY POLICY (uses existing trial model) ---
    Public Shared Function CanDownloadProfiles(eff As LicenseEffectiveState) As Boolean
        Return HasFullEntitlement(eff)
    End Function

    Public Shared Function CanUploadProfiles(eff As LicenseEffectiveState) As Boolean
        Return HasFullEntitlement(eff)
    End Function

    ''' <summary>
    ''' The "30-day" wording matches the limit in ComputeTrialWindow; change both together.
    ''' </summary>
    Public Shared Function DownloadProfilesBlockedMessage() As String
        Return "Downloading profiles from the online Profile Library is only available during the 30-day trial period or with a valid license." & vbCrLf &
               "Install a license to unlock profile downloads."
    End Function

    Public Shared Function UploadProfilesBlockedMessage() As String
        Return "Uploading profiles to the online Profile Library is only available during the 30-day trial period or with a valid license." & vbCrLf &
               "Install a license to unlock profile uploads."
    End Function

    ''' <summary>
    ''' Returns a user-facing explanation as to WHY we’re restricting
    ''' the user to a single instance, using the same EffectiveState model
    ''' as the rest of licensing.
    '''
    ''' This is not a runtime check - purely for showing the right message.
    ''' </summary>
    Public Shared Function MultipleWindowsBlockedMessage(eff As LicenseEffectiveState,
                                                 diag As LicenseState) As String
        ' Returns message text only; callers decide whether to block.
        Select Case eff
            Case LicenseEffectiveState.Licensed, LicenseEffectiveState.Trial
                ' Should never show "single window" message while licensed or in trial,
                ' but if we ever hit this path, say nothing restrictive.
                Return ""
            Case LicenseEffectiveState.Expired
                ' No active trial at all → distinguish "expired license" vs
                ' "trial ended".
                If diag IsNot Nothing AndAlso diag.Status = LicenseValidationStatus.Expired Then
                    Return "Your license has expired. Only one MouseEyes window is allowed." & vbCrLf &
               "Renew or install a license to unlock multiple windows and custom profiles."
                End If

                Return "Your trial period has ended. Only one MouseEyes window is allowed." & vbCrLf &
       "Install a license to unlock multiple windows and custom profiles."

            Case Else
                ' Shouldn't happen if HasFullEntitlement / CanOpenMultipleWindows are used
                Return "Only one MouseEyes window is allowed without an active license."
        End Select
    End Function

    ''' <summary>
    ''' Returns the standard message when custom profiles are blocked.
    ''' </summary>
    Public Shared Function CustomProfilesBlockedMessage() As String
        Return "Custom profiles are only available during the 30-day trial period or with a valid license." & vbCrLf &
   "You can still edit profiles, but a license is needed to unlock the use of custom profiles."
    End Function

    ''' <summary>
    ''' Runtime profile gatekeeper.
    ''' Used by manager/runtime to select an allowed profile for execution.
    ''' </summary>
    Public Shared Function GetRuntimeAllowedProfile(requested As EyeProfileStructure,
                                            eff As LicenseEffectiveState,
                                            silent As Boolean) As EyeProfileStructure
        ' A Nothing request falls back to the built-in "two_eyes" profile.
        If requested Is Nothing Then
            Return ProfileRegistry.GetProfileById("two_eyes")
        End If

        If requested.IsCustom AndAlso Not CanUseCustomProfiles(eff) Then
            ' With silent set, the fallback still happens, just without the dialog.
            If Not silent Then
                Using ab As New AboutForm()
                    ab.ConfigureAsLicensePrompt(vbCrLf & vbCrLf & CustomProfilesBlockedMessage())
                    ab.ShowDialog()
                End Using
            End If
            ' A blocked custom profile is replaced by "two_eyes" rather than failing.
            Return ProfileRegistry.GetProfileById("two_eyes")
        End If

        ' Non-custom profiles pass in every license state.
        Return requested
    End Function

End Class
