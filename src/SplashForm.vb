''' <summary>
''' Shows a splash window whose status line reflects the license state, then fades out and hands
''' focus back to the main form. On load it refreshes the license manager and picks the status text,
''' colour and display time from the effective state. It then starts tmrClose and lays out the
''' version, status, warning and legal labels. When tmrClose fires, or when a licensed user clicks,
''' StartFadeOut swaps tmrClose for tmrFade. tmrFade lowers the opacity step by step and closes the
''' form, and closing activates the main form passed to the constructor.
''' </summary>
Public Class SplashForm

    ' Timing constants
    Friend tmrInterval As Integer = 1500
    ''' <summary>
    ''' Trial and expired states both keep the splash up this long, four times the 1500 ms used when
    ''' licensed.
    ''' </summary>
    Private Const UNENTITLED_INTERVAL_MS As Integer = 6000 ' trial / unlicensed

    Private licenseStatus As LicenseValidationStatus
    ''' <summary>
    ''' Set in Load and read by the click handlers, so only a licensed user can dismiss the splash
    ''' early.
    ''' </summary>
    Private _effectiveState As LicenseEffectiveState
    Private _mainForm As MouseEyesForm

    Sub New(ByVal mainForm As MouseEyesForm)
        InitializeComponent()
        _mainForm = mainForm
        Me.Icon = Utilities.GetAppIcon()
    End Sub

    Private Sub SplashForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' LICENSE DISPLAY
        LicenseManager.Instance.Refresh()

        ' State and EffectiveState are read only after the Refresh above, so the label uses the
        ' refreshed values.
        Dim mgr As LicenseManager = LicenseManager.Instance
        Dim state As LicenseState = mgr.State
        _effectiveState = mgr.EffectiveState

        Select Case _effectiveState

            Case LicenseEffectiveState.Licensed
                ' A licensed state can still lack a payload or an expiry; each missing detail
                ' falls back to the generic "License active" text.
                If state IsNot Nothing AndAlso state.Payload IsNot Nothing Then
                    Select Case state.Payload.LicenseKind
                        Case LicenseKind.Yearly
                            If state.Payload.ExpiresUtc.HasValue Then
                                Dim local = state.Payload.ExpiresUtc.Value.ToLocalTime()
                                lblStatus.Text = $"License expires: {local:MMM d, yyyy}"
                            Else
                                lblStatus.Text = "License active"
                            End If
                        Case LicenseKind.Lifetime
                            lblStatus.Text = "Lifetime license"
                        Case Else
                            lblStatus.Text = "License active"
                    End Select
                Else
                    lblStatus.Text = "License active"
                End If

                lblStatus.ForeColor = SystemColors.ControlText
                tmrInterval = 1500

            Case LicenseEffectiveState.Trial
                Dim localEnd = mgr.TrialEndUtc.ToLocalTime()
                lblStatus.Text = $"Trial ends: {localEnd:MMM d, yyyy}"
                lblStatus.ForeColor = SystemColors.ControlText
                tmrInterval = UNENTITLED_INTERVAL_MS

            Case LicenseEffectiveState.Expired
                ' The expiry date is shown only when validation itself reported Expired and the
                ' payload carries a date; every other expired case gets the free-version message.
                If state IsNot Nothing AndAlso
               state.Status = LicenseValidationStatus.Expired AndAlso
               state.Payload IsNot Nothing AndAlso
               state.Payload.ExpiresUtc.HasValue Then
                    Dim expiredLocal = state.Payload.ExpiresUtc.Value.ToLocalTime()
                    lblStatus.Text = $"License expired: {expiredLocal:MMM d, yyyy}"
                Else
                    lblStatus.Text = "Free version — upgrade anytime."
                End If

                lblStatus.ForeColor = Color.Red
                tmrInterval = UNENTITLED_INTERVAL_MS

        End Select

        ' A state not matched by the Select leaves tmrInterval at its earlier value, 1500 ms
        ' unless something else changed it.
        tmrClose.Interval = tmrInterval
        tmrClose.Start()


        ' Version
        Dim v = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        lblVersion.Text = $"Version: {v.Major}.{v.Minor}.{v.Build}"
        ' Integer division centers the label, e.g. a client width of 400 and a label width of 150
        ' give Left = 125.
        lblVersion.Left = (Me.ClientSize.Width - lblVersion.Width) \ 2
        lblStatus.Left = (Me.ClientSize.Width - lblStatus.Width) \ 2

        'Warnings
        Dim isDebug = System.Diagnostics.Debugger.IsAttached
        lblWarnings.Visible = isDebug
        lblWarnings.Text = If(isDebug, "Warning: Debugging a Release build from Visual Studio", "")

        ' CENTER LABELS
        Utilities.CenterLabelOnForm(lblWarnings, Me)
        Utilities.CenterLabelOnForm(lblVersion, Me)
        Utilities.CenterLabelOnForm(lblStatus, Me)
        Utilities.CenterLabelOnForm(lblLegal, Me)

        ' The warning label is laid out only when a debugger is attached, because that is the only
        ' case where it has text.
        If lblWarnings.Visible Then LayoutWarningsLabel()

    End Sub

    ''' <summary>
    ''' Turns off AutoSize so the warning wraps inside the form width instead of growing past it,
    ''' then sizes its height to the wrapped text.
    ''' </summary>
    Private Sub LayoutWarningsLabel()
        lblWarnings.AutoSize = False

        Dim pad As Integer = 20
        ' With a client width of 400 the label is 360 wide and sits at Left 20; the floor of 50
        ' keeps it usable on a very narrow form.
        Dim targetWidth As Integer = Math.Max(50, Me.ClientSize.Width - (pad * 2))
        lblWarnings.Width = targetWidth
        lblWarnings.TextAlign = ContentAlignment.MiddleCenter

        ' Passing the fixed width with a height of 0 asks for the height needed to wrap the text
        ' at that width.
        Dim pref As Size = lblWarnings.GetPreferredSize(New Size(targetWidth, 0))
        lblWarnings.Height = pref.Height

        lblWarnings.Left = (Me.ClientSize.Width - lblWarnings.Width) \ 2
        lblWarnings.BringToFront()
    End Sub

    Private Sub tmrClose_Tick(sender As Object, e As EventArgs) Handles tmrClose.Tick
        StartFadeOut()
    End Sub

    ' skip waiting for window to close if clicked
    Private Sub SplashForm_Click(sender As Object, e As EventArgs) Handles Me.Click
        ' Trial and expired users must wait for tmrClose; only licensed users can skip it.
        If _effectiveState = LicenseEffectiveState.Licensed Then
            StartFadeOut()
        End If
    End Sub

    Private Sub AllControls_Click(sender As Object, e As EventArgs)
        If _effectiveState = LicenseEffectiveState.Licensed Then
            StartFadeOut()
        End If
    End Sub

    Private Sub StartFadeOut()
        ' Stopping tmrClose first keeps its Tick from calling this again while the fade runs.
        tmrClose.Stop()
        tmrFade.Interval = 50
        tmrFade.Start()
    End Sub

    '----- Fade out and close form ----------------

    Private Sub tmrFade_Tick(sender As Object, e As EventArgs) Handles tmrFade.Tick
        ' Each 50 ms tick removes 0.05 opacity, so from full opacity the form fades over about
        ' twenty ticks, roughly one second, before closing.
        If Me.Opacity > 0.05 Then
            Me.Opacity -= 0.05

        Else
            tmrFade.Stop()

            Me.Close()
        End If
    End Sub

    Private Sub SplashForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The main form may be Nothing, so the null-conditional call skips activation in that
        ' case.
        _mainForm?.Activate()
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

    End Sub
End Class
