''' <summary>
''' The start: prepares the user data, the log, the profiles and the licence, then opens the first
''' MouseEyes window. The program ends through MouseEyesManager.BeginShutdown.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Start()
        Application.Run()
    End Sub

    Friend Function Start() As MouseEyesForm
        ' Before anything opens the settings or the log.
        InstallStampGuard.EnforceFreshUserDataForCurrentInstall()

        Dim manager = MouseEyesManager.Instance
        manager.InitializeLoggingWithRotation()
        manager.LoadModeratorConfiguration()

        ProfileSeeding.SeedUserProfilesFromProgramDataIfNeeded()
        ProfileRegistry.LoadBuiltInProfiles()
        ProfileRegistry.LoadCustomProfileMetadata()

        LicenseManager.Instance.InitializeStateOnceAtStartup()

        Dim mainForm As New MouseEyesForm()
        TaskbarPlacementManager.InitializeTagWithFormId(mainForm, manager.GetNextFormId())
        manager.RegisterForm(mainForm, True)
        manager.InitializeFromSettings(mainForm)
        mainForm.Show()

        If manager.ShowSplashAtStartup OrElse LicenseManager.Instance.EffectiveState <> LicenseEffectiveState.Licensed Then
            Dim splash As New SplashForm(mainForm)
            splash.Show()
        End If

        If Not manager.Settings.HasSeenFirstRunExperience.GetValueOrDefault(False) Then
            manager.StartFirstRunTour(mainForm)
        End If
        Return mainForm
    End Function

End Module
