' The tests share the program's singletons (the manager, the licence), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program started once, as Sub Main starts it, for every test.
''' </summary>
Public Module Started
    ''' <summary>
    ''' Module fields initialize in textual order, so this snapshot is taken before Program.Start
    ''' runs, and FormsOpenedByTheStart is just the forms the start added, such as the splash.
    ''' </summary>
    Private ReadOnly FormsBeforeTheStart As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
    ''' <summary>
    ''' Program.Start runs once, the first time any test touches the module; each test class's
    ''' constructor touches it for this reason.
    ''' </summary>
    Public ReadOnly MainForm As MouseEyesForm = Program.Start()
    Public ReadOnly FormsOpenedByTheStart As List(Of Form) = Application.OpenForms.Cast(Of Form)().Except(FormsBeforeTheStart).ToList()
End Module

Public Class StartTests

    Public Sub New()
        Assert.NotNull(Started.MainForm)
    End Sub

    <Fact>
    Public Sub StartOpensTheEyesWindowAndTheTrialSplash()
        Dim form = Started.MainForm

        Assert.True(form.Visible)
        Assert.Contains(form, MouseEyesManager.Instance.GetAllForms())
        Assert.Equal("two_eyes", form.CurrentProfile.Id)
        Assert.Equal(2, form.DrawableControls.Count)
        Assert.Equal(LicenseEffectiveState.Trial, LicenseManager.Instance.EffectiveState)
        Assert.Single(Started.FormsOpenedByTheStart.OfType(Of SplashForm)())
    End Sub

    <Fact>
    Public Sub EyesLookTowardsTheMouse()
        Dim form = Started.MainForm
        Dim eye = form.DrawableControls(0)

        ' The points lie 1000 px left and right of the form at half its height. The pupil's mean x
        ' must fall on either side of the eye's centre, Position.X + Width \ 2: an eye at x 10 and
        ' 80 wide has its centre at 50.
        form.MouseTimerTick(New Point(form.Left - 1000, form.Top + form.Height \ 2))
        Dim lookingLeft = PupilX(eye)
        form.MouseTimerTick(New Point(form.Right + 1000, form.Top + form.Height \ 2))
        Dim lookingRight = PupilX(eye)

        Assert.True(lookingLeft < eye.Position.X + eye.Size.Width \ 2)
        Assert.True(lookingRight > eye.Position.X + eye.Size.Width \ 2)
    End Sub

    ''' <summary>The mean x of the eye's black (pupil) pixels.</summary>
    Private Shared Function PupilX(eye As DrawableControlAbstract) As Double
        ' Draw paints at the eye's position in form coordinates, so the bitmap reaches the eye's
        ' right and bottom edges plus one pixel.
        Using bmp As New Bitmap(eye.Position.X + eye.Size.Width + 1, eye.Position.Y + eye.Size.Height + 1)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                eye.Draw(g, False)
            End Using
            Dim xs As New List(Of Integer)
            For x = 0 To bmp.Width - 1
                For y = 0 To bmp.Height - 1
                    If bmp.GetPixel(x, y).GetBrightness() < 0.1 Then xs.Add(x)
                Next
            Next
            ' Average throws if no dark pixel was found.
            Return xs.Average()
        End Using
    End Function

    <Fact>
    Public Sub QuitSettingsRestoreSizePlaceAndProfileOnTheNextStart()
        Dim manager = MouseEyesManager.Instance
        Dim form = Started.MainForm
        form.CurrentProfile = ProfileRegistry.GetProfileById("single_eye")
        form.Size = New Size(200, 200)
        form.Location = New Point(123, 321)
        MouseEyesSettingsRepository.SaveRuntimeSettings(manager, form)

        ' A fresh form, never shown, filled only from the saved settings and disposed afterwards.
        Using restored As New MouseEyesForm()
            manager.InitializeFromSettings(restored)

            Assert.Equal(New Point(123, 321), restored.Location)
            Assert.Equal(New Size(200, 200), restored.Size)
            Assert.Equal("single_eye", restored.CurrentProfile.Id)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlDragMakesAnotherWindowInTheTrial()
        Dim manager = MouseEyesManager.Instance
        Dim form = Started.MainForm
        Dim before = manager.GetMouseEyesFormsOpenCount()

        manager.CreateNewForm(form.Size, form.Location, New Point(5, 5), form.CurrentProfile)
        Dim created = manager.GetAllForms().OfType(Of MouseEyesForm)().Last()

        ' The count must rise by one when the copy opens and fall back when it is closed, so the
        ' test leaves the window count as it found it.
        Assert.Equal(before + 1, manager.GetMouseEyesFormsOpenCount())
        Assert.Equal(form.CurrentProfile.Id, created.CurrentProfile.Id)
        manager.RequestCloseForm(created)
        Assert.Equal(before, manager.GetMouseEyesFormsOpenCount())
    End Sub

    <Fact>
    Public Sub TheStartRegistersTheCentreHotkey()
        ' The combination the start registered can't be taken a second time.
        Dim probe As New HotkeyMessageWindow()
        Try
            Assert.False(GlobalHotkeyHelper.RegisterHotKey(probe.Handle, 9200, GlobalHotkeyHelper.MOD_CONTROL Or GlobalHotkeyHelper.MOD_WIN, GlobalHotkeyHelper.VK_HOME))
        Finally
            probe.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AWindowDroppedOnTheTaskbarKeepsThatPlace()
        Dim screenBounds = Screen.PrimaryScreen.Bounds
        ' An external window with the class name of the Windows taskbar, 2 rows high, near the
        ' screen bottom. The form then spans from 60 px above the bottom to 40 px below it, so it
        ' overlaps that window.
        Using taskbar = Process.Start("xterm", $"-class Shell_TrayWnd -geometry 80x2+100+{screenBounds.Bottom - 34}")
            Try
                Threading.Thread.Sleep(1500)
                Dim form = Started.MainForm
                form.Bounds = New Rectangle(150, screenBounds.Bottom - 60, 300, 100)
                TaskbarPlacementManager.CaptureUserPlacementIntent(form)

                Dim intent = TaskbarPlacementManager.GetIntentSnapshot(form)
                Assert.Equal(TaskbarPlacementManager.PlacementMode.OverTaskbar, intent.Mode)
                Assert.Equal(TaskbarPlacementManager.Edge.Bottom, intent.DockEdge)
            Finally
                taskbar.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ALicenceThatDoesNotValidateLeavesTheTrial()
        Dim badLicence = Path.GetTempFileName()
        File.WriteAllText(badLicence, "not a licence")
        Try
            ' The file holds plain text, so the install must report no licence and the effective
            ' state must stay Trial.
            Dim state = LicenseManager.Instance.InstallLicenseFile(badLicence)

            Assert.False(state.IsLicensed)
            Assert.Equal(LicenseEffectiveState.Trial, LicenseManager.Instance.EffectiveState)
        Finally
            ' File.Delete does nothing when no file is there, so this cleanup holds whether or not
            ' the install wrote one.
            File.Delete(MouseEyesPaths.ProgramDataLicensePath)
        End Try
    End Sub

    <Fact>
    Public Sub AnExpiredTrialRefusesExtraWindowsAndCustomProfiles()
        Dim custom As New EyeProfileStructure With {.Id = "mine", .IsCustom = True}

        ' In the Expired state, extra windows are refused with a non-empty message, and a custom
        ' profile falls back to two_eyes. In Trial, the same custom profile object is returned
        ' unchanged.
        Assert.False(LicensePolicy.CanOpenMultipleWindows(LicenseEffectiveState.Expired))
        Assert.NotEmpty(LicensePolicy.MultipleWindowsBlockedMessage(LicenseEffectiveState.Expired, Nothing))
        Assert.Equal("two_eyes", LicensePolicy.GetRuntimeAllowedProfile(custom, LicenseEffectiveState.Expired, True).Id)
        Assert.Same(custom, LicensePolicy.GetRuntimeAllowedProfile(custom, LicenseEffectiveState.Trial, True))
    End Sub

    <Fact>
    Public Sub ProfilesInTheCommonFolderAreSeededIntoTheMenu()
        Dim commonFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MouseEyes", "Profiles")
        Dim seeded = Path.Combine(commonFolder, "SeededTest.json")
        Directory.CreateDirectory(commonFolder)
        ' A profile with one 80 by 80 Eye; its Id is expected to come from the file name,
        ' SeededTest.
        File.WriteAllText(seeded, "{""Controls"":[{""ID"":""e"",""Type"":""Eye"",""Size"":{""Width"":80,""Height"":80}}]}")
        Try
            ' Seeding copies from the common folder, and the refresh reloads the registry so the
            ' menu can list the seeded profile as custom.
            ProfileSeeding.SeedUserProfilesFromProgramDataIfNeeded()
            MouseEyesManager.Instance.RefreshInstalledProfiles()

            Assert.Contains(ProfileRegistry.Profiles, Function(p) p.Id = "SeededTest" AndAlso p.IsCustom)
        Finally
            File.Delete(seeded)
        End Try
    End Sub

End Class
