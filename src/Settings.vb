' Implements a settings dialog that is filled from the current settings in Load, lets the user
' edit them, and, when OK is clicked, sends the edited values out through one event and then
' applies the two hotkey choices itself. The caller sets the height range, current height and
' border/dots flags before the form loads, because Load reads them. PositionNear must be called
' before the form is shown. Checkbox handlers keep the dependent controls enabled or greyed as the
' user edits, and the dialog closes on OK only when both hotkey changes succeed.
Imports System.ComponentModel

Public Class Settings
    ''' <summary>
    ''' Raised on every OK click whose height passes validation, before the hotkeys are applied.
    ''' Subscribers can therefore receive it more than once if a hotkey failure keeps the dialog
    ''' open and the user clicks OK again.
    ''' </summary>
    Public Event SettingsConfirmed(result As SettingsResult)
    Private Sub Settings_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The range shown here comes from MinimumHeight and MaximumHeight, so both must be
        ' assigned before the form loads or the text shows the defaults 80 and 800.
        lblInstructions.Text = $"You can resize the MouseEyes window in two ways:{vbCrLf}{vbCrLf}" &
                               $"1. Enter a new height below (between {MinimumHeight} and {MaximumHeight}).{vbCrLf}" &
                               "2. Or, hold down the Shift key and hover over the eyes to reveal red corner handles. Click and drag a corner to resize the window proportionally."

        txtHeightInput.Text = CurrentHeight.ToString()
        ' Initialize the slider and label
        updateTrackLabel(trackPointerRefresh, lblTrackPointer, " ms")

        ' Initialize checkbox and sliders states
        chkAlwaysOnTop.Checked = MouseEyesManager.Instance.AlwaysOnTop
        chkShowBorder.Checked = ShowBorder
        chkShowDots.Checked = ShowDots
        ' TrackBar.Value throws ArgumentOutOfRangeException when the timer interval lies outside
        ' the slider's Minimum..Maximum, so the designer range must cover every interval the
        ' manager can hold.
        trackPointerRefresh.Value = MouseEyesManager.Instance.MouseTimer.Interval
        trackTopMostRefresh.Value = MouseEyesManager.Instance.TopMostRefreshTimer.Interval
        ' Setting chkAlwaysOnTop.Checked above may already have run its CheckedChanged handler,
        ' but that only happens when the value changed. This block applies the same dependent
        ' state unconditionally.
        If MouseEyesManager.Instance.AlwaysOnTop Then
            chkAllowedOnTaskbar.Enabled = True
            chkAllowedOnTaskbar.Checked = MouseEyesManager.Instance.AllowedOnTaskbar
            trackTopMostRefresh.Enabled = True
            lblTrackTopMost.ForeColor = SystemColors.ControlText
            lblRefreshOnTraskbar.ForeColor = SystemColors.ControlText
        Else
            chkAllowedOnTaskbar.Enabled = False
            chkAllowedOnTaskbar.Checked = False
            trackTopMostRefresh.Enabled = False
            lblTrackTopMost.ForeColor = SystemColors.GrayText
            lblRefreshOnTraskbar.ForeColor = SystemColors.GrayText
        End If

        ' Initialize hotkey settings
        Select Case MouseEyesManager.Instance.hotkeyJumpToCenter
            ' If the stored value matches none of these cases, no radio button is checked.
            ' btnOK_Click then maps that state to Off through its Case Else.
            Case MouseEyesManager.hotKeyJumpToCenterSetting.CtrlAltShiftHome
                rdoCtrlAltShiftHome.Checked = True
            Case MouseEyesManager.hotKeyJumpToCenterSetting.CtrlWinHome
                rdoCtrlWinHome.Checked = True
            Case MouseEyesManager.hotKeyJumpToCenterSetting.Off
                rdoCenterMouseOff.Checked = True
        End Select

        Select Case MouseEyesManager.Instance.hotKeyFlashMouse
            Case MouseEyesManager.hotKeyFlashMouseSetting.CtrlAltShiftEnd
                rdoFlashCtrlAltShiftEnd.Checked = True
            Case MouseEyesManager.hotKeyFlashMouseSetting.CtrlWinEnd
                rdoFlashCtrlWinEnd.Checked = True
            Case MouseEyesManager.hotKeyFlashMouseSetting.Off
                rdoFlashMouseOff.Checked = True
        End Select

        ' Disable "show splash at startup" option if license is not currently validated
        ' Refresh license state before gating the option
        LicenseManager.Instance.Refresh()
        ' Only the Licensed state counts as active. Every other effective state disables the
        ' splash option.
        Dim hasActiveLicense As Boolean = LicenseManager.Instance.EffectiveState = LicenseEffectiveState.Licensed
        If Not IsNothing(chkShowSplashAtStartup) Then
            chkShowSplashAtStartup.Enabled = hasActiveLicense
            If hasActiveLicense Then
                ' When licensed and active, use saved preference
                chkShowSplashAtStartup.Checked = MouseEyesManager.Instance.ShowSplashAtStartup
            Else
                ' For trial/expired/invalid/revoked, forced to show -> show as checked and disabled
                chkShowSplashAtStartup.Checked = True
            End If
            ToolTip1.SetToolTip(chkShowSplashAtStartup, "Requires an active (non-expired) license. Trial/Expired always show the Splash screen.")
        End If

        ' Initialize Windows startup setting (always enabled)
        If Not IsNothing(chkRunAtStartup) Then
            chkRunAtStartup.Checked = MouseEyesManager.Instance.RunAtWindowsStartup
            ToolTip1.SetToolTip(chkRunAtStartup, "Launch MouseEyes automatically when you sign in to Windows.")
        End If
        ' Escape now triggers btnCancel and Enter triggers btnOK. CausesValidation = False lets
        ' Cancel close the form without running validation on the focused control.
        CancelButton = btnCancel
        AcceptButton = btnOK
        btnCancel.CausesValidation = False

        ToolTip1.SetToolTip(rdoCenterMouseOff, "Disables the hotkey that jumps the mouse to the center of the screen.")
        ToolTip1.SetToolTip(rdoCtrlAltShiftHome, "Enable the hotkey Ctrl + Alt + Shift + Home to jump the mouse to the center of the screen.")
        ToolTip1.SetToolTip(rdoCtrlWinHome, "Enable the hotkey Ctrl + Win + Home to jump the mouse to the center of the screen.")

        ToolTip1.SetToolTip(chkAlwaysOnTop, "Keep the MouseEyes window above all other windows.")
        ToolTip1.SetToolTip(chkAllowedOnTaskbar, "Allow the MouseEyes application to show in the taskbar when 'Always on Top' is enabled.")
        ToolTip1.SetToolTip(chkShowBorder, "Toggle the visibility of the border around the MouseEyes window.")
        ToolTip1.SetToolTip(chkShowDots, "Toggle the visibility of the designer aid dots at the corners of the MouseEyes window and controls. This is useful for debugging positioning of the controls.")

        ToolTip1.SetToolTip(trackPointerRefresh, "Adjust how frequently the pointer position is updated (in milliseconds). Lower values may increase CPU usage.")
        ToolTip1.SetToolTip(trackTopMostRefresh, "Adjust how frequently the 'always on top' status is refreshed (in milliseconds). This can help ensure the window stays on top, but lower values may increase CPU usage.")
    End Sub

    ' Helper method to update slider label
    Private Sub updateTrackLabel(track As TrackBar, label As Label, suffix As String)
        ' Formats the value with its unit, e.g. 30 with " ms" gives "30 ms".
        label.Text = $"{track.Value}{suffix}"
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowBorder As Boolean

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowDots As Boolean = False

    ''' <summary>
    ''' Defaults used when the caller does not assign the range or the current height before Load.
    ''' </summary>
    Private _minimumHeight As Integer = 80
    Private _maximumHeight As Integer = 800
    Private _currentHeight As Integer = 200

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MinimumHeight As Integer
        Get
            Return _minimumHeight
        End Get
        Set(value As Integer)
            _minimumHeight = value
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MaximumHeight As Integer
        Get
            Return _maximumHeight
        End Get
        Set(value As Integer)
            _maximumHeight = value
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentHeight As Integer
        Get
            Return _currentHeight
        End Get
        Set(value As Integer)
            _currentHeight = value
        End Set
    End Property

    Private Sub txtHeightInput_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtHeightInput.KeyPress
        ' Allow only numeric input and control characters
        If Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) Then
            ' Marking the key handled drops it, so only digits, backspace and other control
            ' characters reach the box. Pasted text is not filtered here, which is why btnOK_Click
            ' still parses with TryParse.
            e.Handled = True
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim parsedHeight As Integer
        ' Validation order is parse first, then range. For example, "50" parses but fails 50 >= 80
        ' with the default minimum, so the Invalid Range message appears and the form stays open.
        If Integer.TryParse(txtHeightInput.Text, parsedHeight) Then
            If parsedHeight >= MinimumHeight AndAlso parsedHeight <= MaximumHeight Then
                ' Create a SettingsResult object to pass to the event handler
                Dim btnOK_Settings As New SettingsResult With {
                    .NewHeight = parsedHeight,
                    .PointerRefreshRate = PointerRefreshRate,
                    .TopMostRefreshRate = TopMostRefreshRate,
                    .AlwaysOnTop = chkAlwaysOnTop.Checked,
                    .AllowOnTaskbar = chkAllowedOnTaskbar.Checked,
                    .ShowBorder = chkShowBorder.Checked,
                    .ShowDots = chkShowDots.Checked,
                    .ShowSplashAtStartup = chkShowSplashAtStartup.Checked,
                    .RunAtWindowsStartup = chkRunAtStartup.Checked
                }

                ' Raise the event with all the settings
                RaiseEvent SettingsConfirmed(btnOK_Settings)
                ' Records whether either hotkey change failed. Both changes are always attempted,
                ' and the form closes only if neither failed.
                Dim hasError = False

                ' Handle hotkey setting changes
                Dim newHotkeySetting As MouseEyesManager.hotKeyJumpToCenterSetting
                ' Select Case True takes the first radio button that is checked. If neither hotkey
                ' option is checked, the setting falls through to Off.
                Select Case True
                    Case rdoCtrlAltShiftHome.Checked
                        newHotkeySetting = MouseEyesManager.hotKeyJumpToCenterSetting.CtrlAltShiftHome
                    Case rdoCtrlWinHome.Checked
                        newHotkeySetting = MouseEyesManager.hotKeyJumpToCenterSetting.CtrlWinHome
                    Case Else
                        newHotkeySetting = MouseEyesManager.hotKeyJumpToCenterSetting.Off
                End Select

                ' TryChangeCenterHotkey reports failure with False rather than an exception. The
                ' warning is shown and the dialog stays open so another combination can be chosen.
                If Not MouseEyesManager.Instance.TryChangeCenterHotkey(newHotkeySetting) Then
                    ' Show an error message if registration fails as maybe this hotkey is already in use.
                    hasError = True
                    MessageBox.Show("That hotkey is already in use by another application or reserved by Windows.", "Hotkey Unavailable", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If


                ' Handle hotkey setting changes
                Dim newFlashHotkeySetting As MouseEyesManager.hotKeyFlashMouseSetting
                Select Case True
                    Case rdoFlashCtrlAltShiftEnd.Checked
                        newFlashHotkeySetting = MouseEyesManager.hotKeyFlashMouseSetting.CtrlAltShiftEnd
                    Case rdoFlashCtrlWinEnd.Checked
                        newFlashHotkeySetting = MouseEyesManager.hotKeyFlashMouseSetting.CtrlWinEnd
                    Case Else
                        newFlashHotkeySetting = MouseEyesManager.hotKeyFlashMouseSetting.Off
                End Select

                ' Same handling as the center hotkey. A failure here is independent, so both
                ' warnings can appear on one click.
                If Not MouseEyesManager.Instance.TryChangeFlashHotkey(newFlashHotkeySetting) Then
                    ' Show an error message if registration fails as maybe this hotkey is already in use.
                    hasError = True
                    MessageBox.Show("That hotkey is already in use by another application or reserved by Windows.", "Hotkey Unavailable", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                ' Nothing is rolled back on a hotkey failure. SettingsConfirmed has already
                ' delivered the other settings by this point.
                If Not hasError Then Close()
            Else
                MessageBox.Show($"Please enter a number between {MinimumHeight} and {MaximumHeight}.", "Invalid Range", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Else
            MessageBox.Show("Please enter a valid numeric value.", "Invalid Input", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Closes without raising SettingsConfirmed, so no edited value leaves the dialog.
        Close()
    End Sub

    Public Sub PositionNear(ownerForm As Form)
        ' Position the settings window near the owner form but ensure it stays within screen bounds
        Dim desiredPosition As New Point(ownerForm.Right + 10, ownerForm.Top)
        Dim screenRect As Rectangle = Screen.FromControl(ownerForm).WorkingArea

        ' Check if the form fits within the screen bounds
        Dim newLeft As Integer = Math.Min(desiredPosition.X, screenRect.Right - Me.Width)
        Dim newTop As Integer = Math.Min(desiredPosition.Y, screenRect.Bottom - Me.Height)

        ' Applied after the Min step, so a form larger than the working area is pinned to the left
        ' and top edges rather than pushed off-screen.
        newLeft = Math.Max(screenRect.Left, newLeft)
        newTop = Math.Max(screenRect.Top, newTop)

        ' Manual start position makes the form honour Location when it is shown, so this method
        ' must run before Show or ShowDialog.
        StartPosition = FormStartPosition.Manual
        Location = New Point(newLeft, newTop)
    End Sub

    Private Sub chkAlwaysOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles chkAlwaysOnTop.CheckedChanged
        If chkAlwaysOnTop.Checked Then
            chkAllowedOnTaskbar.Enabled = True
            ' Re-checking always-on-top restores the manager's saved taskbar preference rather
            ' than the box's previous state in this dialog.
            chkAllowedOnTaskbar.Checked = MouseEyesManager.Instance.AllowedOnTaskbar
            trackTopMostRefresh.Enabled = True
            lblTrackTopMost.ForeColor = SystemColors.ControlText
            lblRefreshOnTraskbar.ForeColor = SystemColors.ControlText

        Else
            chkAllowedOnTaskbar.Enabled = False
            ' Unchecking here raises chkAllowedOnTaskbar_CheckedChanged, which also disables the
            ' slider.
            chkAllowedOnTaskbar.Checked = False
            trackTopMostRefresh.Enabled = False
            lblTrackTopMost.ForeColor = SystemColors.GrayText
            lblRefreshOnTraskbar.ForeColor = SystemColors.GrayText
        End If
    End Sub
    Private Sub chkAllowedOnTaskbar_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllowedOnTaskbar.CheckedChanged
        ' The top-most refresh slider is usable only while showing on the taskbar is allowed.
        trackTopMostRefresh.Enabled = chkAllowedOnTaskbar.Checked
    End Sub
    Private Sub trackPointerRefresh_ValueChanged(sender As Object, e As EventArgs) Handles trackPointerRefresh.ValueChanged
        ' Keeps the label in step with every slider move, including the programmatic assignment in
        ' Load.
        lblTrackPointer.Text = $"{trackPointerRefresh.Value} ms"
    End Sub
    Private Sub trackTopMostRefresh_ValueChanged(sender As Object, e As EventArgs) Handles trackTopMostRefresh.ValueChanged
        lblTrackTopMost.Text = $"{trackTopMostRefresh.Value} ms"
    End Sub

    Private Sub chkShowDots_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowDots.CheckedChanged
        ' ShowDots follows the checkbox immediately, including when Load assigns it, rather than
        ' only when OK is clicked.
        ShowDots = chkShowDots.Checked
    End Sub

    ' Properties to expose slider values
    Public ReadOnly Property PointerRefreshRate As Integer
        Get
            ' These properties read the controls live, so they return the values currently shown
            ' in the dialog, whether or not they have been confirmed.
            Return trackPointerRefresh.Value
        End Get
    End Property

    Public ReadOnly Property TopMostRefreshRate As Integer
        Get
            Return trackTopMostRefresh.Value
        End Get
    End Property
    Public ReadOnly Property AllowOnTaskbar As Boolean
        Get
            Return chkAllowedOnTaskbar.Checked
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' ProcessCmdKey sees F1 before the focused control does. Returning True marks the key as
        ' handled, so help opens from any field, and all other keys pass on to normal processing.
        If keyData = Keys.F1 Then
            MouseEyesManager.Instance.ShowHelpForm(Me, "Settings")
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
