''' <summary>
''' Drives the settings dialog, the help window, the first-run tour and the About box through their
''' own controls on the running program and checks what each changes. Three of the four tests take
''' the main form from Program.Start, and all use the shared MouseEyesManager.Instance. The help
''' test writes the manager's _helpForm field directly to set up a window that is already open. The
''' tour test drives the form with PressKey, which sends key-down messages through the form's
''' preprocessing instead of a real keyboard.
''' </summary>
Public Class DialogTests

    <Fact>
    Public Sub SettingsApplyHeightDotsAndRunAtStartupUpToTheNextStart()
        Dim form = Program.Start()
        Dim manager = MouseEyesManager.Instance
        manager.DisplaySettingsForm(form)
        ' Last() rather than Single(), so a Settings window left open by something else does not
        ' fail the lookup.
        Dim dialog = Application.OpenForms.OfType(Of Settings)().Last()

        dialog.txtHeightInput.Text = "200"
        dialog.chkShowDots.Checked = True
        dialog.chkRunAtStartup.Checked = True
        dialog.btnOK.PerformClick()

        Assert.Equal(200, form.Height)
        Assert.True(form.ShowDots)
        ' The next start reads the saved settings and hands the value to StartupManager.
        MouseEyesSettingsRepository.SaveRuntimeSettings(manager, manager.GetFormToSave())
        manager.InitializeFromSettings(Nothing)
        Assert.True(StartupManager.IsEnabledForThisInstall())
    End Sub

    <Fact>
    Public Sub HelpBesideTheProgramHasEveryTopicAndASecondRequestReusesItsWindow()
        Dim programFolder = Path.GetDirectoryName(GetType(MouseEyesManager).Assembly.Location)
        Dim html = File.ReadAllText(Path.Combine(programFolder, "Help", "MouseEyes_Help.html"))
        ' GetFields() returns the public fields, and GetValue(Nothing) reads each shared one.
        ' Every HELP_TOPIC_ value, lowercased, must appear as an id attribute in the help page: a
        ' value "Settings" would need id="settings".
        For Each topic In GetType(MouseEyesManager).GetFields().Where(Function(f) f.Name.StartsWith("HELP_TOPIC_"))
            Assert.Contains($"id=""{CStr(topic.GetValue(Nothing)).ToLowerInvariant()}""", html)
        Next

        ' The open help window as the first request leaves it; under Mono its browser has no page.
        Dim manager = MouseEyesManager.Instance
        Dim helpForm As New Form()
        helpForm.Controls.Add(New WebBrowser())
        manager._helpForm = helpForm
        manager.ShowHelpForm(Nothing, MouseEyesManager.HELP_TOPIC_SETTINGS)
        ' Same passes only if the request kept the open window rather than building a new one.
        Assert.Same(helpForm, manager._helpForm)
    End Sub

    <Fact>
    Public Sub TourFollowsTheWindowThroughItsStepsAndIsNotOfferedAgain()
        Dim form = Program.Start()
        Dim manager = MouseEyesManager.Instance
        manager.StartFirstRunTour(form)
        Dim tour = manager._tourForm

        ' The key presses, the extra window opened and closed and the menu shown and closed are
        ' the actions the test expects to take the tour to its last text.
        PressKey(form, Keys.Right)
        PressKey(form, Keys.Add)
        manager.CreateNewForm(form.Size, form.Location, Point.Empty, form.CurrentProfile)
        manager.RequestCloseForm(CType(manager.GetAllForms().Last(), MouseEyesForm))
        form.ContextMenuStrip.Show(form, Point.Empty)
        form.ContextMenuStrip.Close()

        Assert.StartsWith("Congratulations!", tour.lblInstructions.Text)
        tour.btnCloseTour.PerformClick()
        ' After the tour is closed, a fresh start must leave _tourForm unset, so the tour is not
        ' offered a second time.
        Program.Start()
        Assert.Null(manager._tourForm)
    End Sub

    <Fact>
    Public Sub AboutShowsTheTrialsEndAndTheVersion()
        Program.Start()
        Using about As New AboutForm()
            about.Show()

            ' The expected text uses the trial end in local time, as a short month name, the day
            ' without a leading zero and a four-digit year, in the current culture.
            Dim trialEnd = LicenseManager.Instance.TrialEndUtc.ToLocalTime().ToString("MMM d, yyyy")
            Assert.Equal($"License: Trial (ends {trialEnd})", about.lblLicenseStatus.Text)
            Assert.StartsWith("Version: ", about.lblVersion.Text)
        End Using
    End Sub

    Private Shared Sub PressKey(form As Form, key As Keys)
        ' &H100 is the Win32 WM_KEYDOWN message with the key code as wParam; PreProcessMessage
        ' runs it through the form's key handling.
        Dim msg = Message.Create(form.Handle, &H100, New IntPtr(key), IntPtr.Zero)
        form.PreProcessMessage(msg)
    End Sub

End Class
