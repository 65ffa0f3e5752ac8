Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Reflection

Friend Module Utilities

    ''' <summary>
    ''' Shared by every caller of GetAppIcon, so disposing the returned icon would break later
    ''' users.
    ''' </summary>
    Private _cachedIcon As Icon = Nothing  ' Private cached icon instance

    ''' <summary>
    ''' Checks if the internet is available.
    ''' </summary>
    ''' <returns>True if internet is available, otherwise False.</returns>
    Public Function IsInternetAvailable() As Boolean

        ' Returns True if the internet connection is available, False otherwise.
        Try
            ' This only reports that some non-loopback, non-tunnel adapter is up; it does not
            ' prove internet reachability.
            Return NetworkInterface.GetIsNetworkAvailable()
        Catch
            ' Any failure while querying adapters is treated as offline.
            Return False
        End Try
        
    End Function

    '--------------------------------------------------------------------
    ' LocateFormNearForm
    '
    ' Purpose:
    '   Position a window (typically a modal dialog such as a license
    '   nag or confirmation box) initially near another form so it
    '   appears close to the user's current focus.
    '
    ' Behavior:
    '   • Prefers placement immediately to the RIGHT of the source form.
    '   • If the dialog would overflow the right edge of the screen,
    '     it is instead placed immediately to the LEFT of the source form.
    '   • A fixed gap controls horizontal spacing.
    '   • Vertical position aligns with the top of the source form.
    '   • Final adjustments keep the dialog vertically within the
    '     screen's working area (taskbar excluded).
    '
    ' Usage notes:
    '   • This is an initial-position helper only. It does not
    '     track or follow the source form after the dialog is shown.
    '
    ' Assumptions:
    '   • Screen.WorkingArea is used so the dialog stays clear of
    '     taskbars or alternate shell docks.
    '   • Form.StartPosition is forced to Manual so that the
    '     computed location takes effect.
    '--------------------------------------------------------------------
 
    Friend Sub LocateFormNearForm(sourceForm As Form, formToLocate As Form)
        ' Example: source Right 500 gives leftEdge 520, and a 300-wide dialog fits only if
        ' workingArea.Right is at least 820.
        Const GAP As Integer = 20 ' 20 pixels gap

        ' Figure out the working area of the screen the source form lives on.
        Dim workingArea As Rectangle = Screen.FromControl(sourceForm).WorkingArea

        ' Make sure our Left edge location is honored by WinForms when we set it.
        formToLocate.StartPosition = FormStartPosition.Manual

        Dim leftEdge As Integer = sourceForm.Right + GAP

        If leftEdge + formToLocate.Width <= workingArea.Right Then
            ' There is room on the relative right – use it.
            formToLocate.Location = New Point(leftEdge, sourceForm.Top)
        Else
            ' No room to the right – fall back to the relative left.
            Dim leftLeft As Integer = sourceForm.Left - formToLocate.Width - GAP
            ' This left fallback is not checked against workingArea.Left.
            formToLocate.Location = New Point(leftLeft, sourceForm.Top)
        End If

        ' Final guard – keep the whole dialog on screen vertically.
        If formToLocate.Bottom > workingArea.Bottom Then
            ' The top check runs after this one, so a dialog taller than the working area ends up
            ' top-aligned.
            formToLocate.Top = workingArea.Bottom - formToLocate.Height
        End If
        If formToLocate.Top < workingArea.Top Then
            formToLocate.Top = workingArea.Top
        End If
    End Sub


    Friend Function IsShiftKeyPressed() As Boolean
        ' Masking lets Shift count even while Ctrl or Alt are also held.
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

    ''' <summary>
    ''' Centers a window on the primary screen using the full screen bounds.
    ''' </summary>
    ''' <param name="form">
    ''' The window to center on the primary screen. Works with any form type.
    ''' Any form passed to this routine must be guaranteed to have been fully
    ''' loaded already.
    ''' </param>
    ''' <remarks>
    ''' Intended for specialized first-run or splash window positioning where
    ''' work area centering is undesirable.
    '''
    ''' The current form location never impacts this procedure.
    ''' This procedure always centers on the screen according to the current
    ''' screen size.
    ''' </remarks>
    Friend Sub CenterFormOnScreen(form As Form)
        ' Bounds includes the taskbar, so the form may overlap it; CenterFormOnScreenWorkingArea
        ' avoids that.
        Dim formScreen = Screen.PrimaryScreen.Bounds

        ' Example: a 1920x1080 screen and a 400x300 form give (760, 390); integer division drops
        ' an odd leftover pixel.
        form.Location = New Point(
        formScreen.Left + (formScreen.Width - form.Width) \ 2,
        formScreen.Top + (formScreen.Height - form.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Centers a window on the primary screen using the working area
    ''' (excluding the taskbar).
    ''' </summary>
    ''' <param name="form">
    ''' The window to center on the primary screen. Works with any form type.
    ''' Use a main form or a splash subform as necessary, any form passed to this routine
    ''' must be guaranteed to have been fully loaded already.
    ''' </param>
    ''' <remarks>
    ''' This procedure always centers within the screen's working area,
    ''' preventing the window from appearing under the Windows taskbar.
    ''' Nothing happens if no form is passed.
    ''' </remarks>
    Friend Sub CenterFormOnScreenWorkingArea(form As Form)
        If form IsNot Nothing Then
            Dim workingArea = Screen.PrimaryScreen.WorkingArea
            ' Manual keeps WinForms from replacing this location with its own start position when
            ' the form is first shown.
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(
            workingArea.Left + (workingArea.Width - form.Width) \ 2,
            workingArea.Top + (workingArea.Height - form.Height) \ 2)
        End If
    End Sub

    ''' <summary>
    ''' Center a label horizontally on a form.
    ''' </summary>
    ''' <param name="label">
    ''' The label to center. This label must be on the form passed in to the parameter.
    ''' </param>
    ''' <param name="form">
    ''' The window that contains the label that should be centered on it.
    ''' </param>
    ''' <remarks>
    ''' If you need to center and label both horizontally and vertically you'll need
    ''' to extend this routine to do the vertical centering as well.
    ''' </remarks>
    Friend Sub CenterLabelOnForm(label As Label, form As Form)
        ' Client width excludes borders; an AutoSize label needs its final text first, or Width is
        ' stale.
        label.Left = (form.ClientSize.Width - label.Width) \ 2
    End Sub

    ''' <summary>
    ''' Validates if the provided email address is in a proper format.
    ''' </summary>
    ''' <param name="emailAddress">The email address to validate.</param>
    ''' <returns>True if the email address is valid, otherwise False.</returns>
    ''' <remarks>
    ''' The function does not check if the email address actually exists or is deliverable.
    ''' 
    ''' If the email doesn't parse, the MailAddress(email) constructor throws 
    ''' a FormatException, which we catch and return False.
    ''' 
    ''' System.Net.Mail.MailAddress(address).Address normalizes common address 
    ''' forms (e.g. "Name <user@host>" → "user@host"), so such forms are rejected.
    ''' The OrdinalIgnoreCase makes the comparison forgiving for case differences.
    ''' </remarks>
    Friend Function IsValidEmailAddress(emailAddress As String) As Boolean
        ' Null, empty and whitespace-only input is rejected before the constructor sees it.
        If String.IsNullOrWhiteSpace(emailAddress) Then Return False

        Try
            Dim mail = New System.Net.Mail.MailAddress(emailAddress)
            Return mail.Address.Equals(emailAddress, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function



    Public Function GetAppIcon() As Drawing.Icon
        ' Return the cached icon if it was already loaded
        If _cachedIcon IsNot Nothing Then Return _cachedIcon

        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        ' Manifest names are namespace-qualified; if this name stops matching, the stream is
        ' Nothing and the method returns Nothing.
        Dim resourceName As String = "MouseEyes.MouseEyes.ico"

        Using stream As Stream = assembly.GetManifestResourceStream(resourceName)
            ' A missing resource leaves the cache empty, so every later call repeats the lookup.
            If stream IsNot Nothing Then
                Dim icon As New Icon(stream)
                _cachedIcon = icon
            End If
        End Using

        Return _cachedIcon
    End Function

End Module
