''' <summary>
''' The main MouseEyes window: a borderless canvas that shows a profile following the mouse. The
''' manager owns every instance; TaskbarPlacementManager owns its Tag.
''' </summary>
Public Class MouseEyesForm
    Inherits ProfileCanvasFormAbstract

    Private Const CORNER_SIZE As Integer = 10
    Private Const MOVE_STEP As Integer = 1
    Private Const MOVE_STEP_FAST As Integer = 10
    Private Const RESIZE_STEP As Integer = 2
    Private Const RESIZE_STEP_FAST As Integer = 20

    ''' <summary>
    ''' A window made by Ctrl+drag during the tour without a licence; it closes when the drag ends.
    ''' </summary>
    Public Property IsTourPreview As Boolean

    Public Event FormMoved(newLocation As Point)
    Public Event FormResized(newSize As Size)
    Public Event ContextMenuOpened()

    Private WithEvents profileMenu As New ContextMenuStrip()
    Private mnuAlwaysOnTop As ToolStripMenuItem
    Private ReadOnly cornerPanels As New List(Of Panel)

    Private isDragging As Boolean
    Private dragOffset As Point
    Private dragStartLocation As Point

    Private isResizing As Boolean
    Private resizeCorner As Panel
    Private resizeStartBounds As Rectangle
    Private resizeStartCursor As Point

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        KeyPreview = True
        DoubleBuffered = True
        Text = "MouseEyes"
        Icon = Utilities.GetAppIcon()
        ContextMenuStrip = profileMenu

        ' Red corner handles, shown while Shift is held over the window.
        For Each corner In {ContentAlignment.TopLeft, ContentAlignment.TopRight, ContentAlignment.BottomLeft, ContentAlignment.BottomRight}
            Dim cornerPanel As New Panel With {.Size = New Size(CORNER_SIZE, CORNER_SIZE), .BackColor = Color.Red, .Visible = False, .Tag = corner}
            cornerPanel.Cursor = If(corner = ContentAlignment.TopLeft OrElse corner = ContentAlignment.BottomRight, Cursors.SizeNWSE, Cursors.SizeNESW)
            AddHandler cornerPanel.MouseDown, AddressOf Corner_MouseDown
            AddHandler cornerPanel.MouseMove, AddressOf Corner_MouseMove
            AddHandler cornerPanel.MouseUp, AddressOf Corner_MouseUp
            cornerPanels.Add(cornerPanel)
            Controls.Add(cornerPanel)
        Next

        RebuildContextMenu()
    End Sub

    Public Sub New(size As Size, location As Point)
        Me.New()
        Me.Size = size
        Me.Location = location
        TaskbarPlacementManager.InitializeTagWithFormId(Me, MouseEyesManager.Instance.GetNextFormId())
        MouseEyesManager.Instance.RegisterForm(Me)
    End Sub

#Region "Profile and painting"

    Public Overrides Sub ApplyProfile(profile As EyeProfileStructure)
        Dim layout = ProfileLayoutEngine.BuildLayout(profile, ClientSize.Height)

        DisposeAndClearDrawables()
        CurrentProfile = layout.UsedProfile
        For Each d In layout.Drawables
            d.ParentForm = Me
            m_drawableControls.Add(d)
        Next

        Size = layout.FinalFormSize
        PositionCornerPanels()
        RebuildContextMenu()
        Invalidate()
    End Sub

    Public Overrides Sub MouseTimerTick(mousePosition As Point)
        GlobalMousePosition = mousePosition
        For Each d In DrawableControls
            d.Update()
        Next

        ' The handles stay while a resize is under way, even if Shift is released.
        Dim showHandles = isResizing OrElse (Utilities.IsShiftKeyPressed() AndAlso Bounds.Contains(mousePosition))
        If cornerPanels(0).Visible <> showHandles Then
            For Each cornerPanel In cornerPanels
                cornerPanel.Visible = showHandles
            Next
        End If

        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        For Each d In DrawableControls.OrderBy(Function(c) c.ZOrder)
            d.Draw(e.Graphics, ShowDots)
        Next

        If ShowDots Then
            For Each d In DrawableControls
                d.DrawDots(e.Graphics)
            Next
        End If

        If ShowBorder Then
            Using borderPen As New Pen(Color.Black, 1)
                e.Graphics.DrawRectangle(borderPen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            End Using
        End If
    End Sub

    Public Sub ToggleBorder(show As Boolean)
        ShowBorder = show
        Invalidate()
    End Sub

    ''' <summary>
    ''' Resizes the window to a new height; the profile gives the width.
    ''' </summary>
    Public Sub ResizeYourself(newHeight As Integer)
        newHeight = Math.Max(ProfileLayoutEngine.MIN_FORM_HEIGHT, Math.Min(ProfileLayoutEngine.MAX_FORM_HEIGHT, newHeight))
        If CurrentProfile IsNot Nothing Then
            Size = ProfileLayoutEngine.Resize(CurrentProfile, newHeight, Width, m_drawableControls)
        Else
            Height = newHeight
        End If
        PositionCornerPanels()
        Invalidate()
    End Sub

    Public Sub PositionCornerPanels()
        For Each cornerPanel In cornerPanels
            Dim corner = CType(cornerPanel.Tag, ContentAlignment)
            Dim x = If(corner = ContentAlignment.TopLeft OrElse corner = ContentAlignment.BottomLeft, 0, ClientSize.Width - CORNER_SIZE)
            Dim y = If(corner = ContentAlignment.TopLeft OrElse corner = ContentAlignment.TopRight, 0, ClientSize.Height - CORNER_SIZE)
            cornerPanel.Location = New Point(x, y)
        Next
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        PositionCornerPanels()
    End Sub

#End Region

#Region "Window behaviour"

    Public Sub ForceTopMost()
        If Not MouseEyesManager.Instance.AlwaysOnTop Then Return
        TopMost = True
        BringToFront()
    End Sub

    Public Sub CenterMouse()
        Dim area = Screen.FromControl(Me).Bounds
        Cursor.Position = New Point(area.Left + area.Width \ 2, area.Top + area.Height \ 2)
    End Sub

    Public Sub StartDrag(screenPoint As Point, dragOffset As Point)
        isDragging = True
        Me.dragOffset = dragOffset
        dragStartLocation = screenPoint - dragOffset
    End Sub

    Private Sub EndMove()
        TaskbarPlacementManager.CaptureUserPlacementIntent(Me)
        RaiseEvent FormMoved(Location)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' A click alone does not give the borderless window the keys (F1, arrows) under Mono's X11.
        Focus()
        If e.Button <> MouseButtons.Left Then Return

        If (ModifierKeys And Keys.Control) = Keys.Control Then
            MouseEyesManager.Instance.CreateNewForm(Size, Location, e.Location, CurrentProfile)
        Else
            Capture = True
            StartDrag(Cursor.Position, e.Location)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If isDragging Then
            Location = Cursor.Position - dragOffset
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not isDragging Then Return

        isDragging = False
        Capture = False
        If IsTourPreview Then
            Close()
        ElseIf Location <> dragStartLocation Then
            EndMove()
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Dim target = HitTopmostDrawable(e.Location)
        If target IsNot Nothing Then
            Dim local = ToDrawablePoint(e.Location, target)
            target.OnDoubleClick(New MouseEventArgs(e.Button, e.Clicks, local.X, local.Y, e.Delta))
        End If
    End Sub

    Private Sub Corner_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        isResizing = True
        resizeCorner = CType(sender, Panel)
        resizeStartBounds = Bounds
        resizeStartCursor = Cursor.Position
    End Sub

    Private Sub Corner_MouseMove(sender As Object, e As MouseEventArgs)
        If Not isResizing Then Return
        Dim corner = CType(resizeCorner.Tag, ContentAlignment)
        Dim dy = Cursor.Position.Y - resizeStartCursor.Y
        Dim isTop = corner = ContentAlignment.TopLeft OrElse corner = ContentAlignment.TopRight
        ResizeYourself(If(isTop, resizeStartBounds.Height - dy, resizeStartBounds.Height + dy))

        ' The corner opposite the cornerPanel stays where it was.
        Dim x = If(corner = ContentAlignment.TopLeft OrElse corner = ContentAlignment.BottomLeft, resizeStartBounds.Right - Width, resizeStartBounds.Left)
        Dim y = If(isTop, resizeStartBounds.Bottom - Height, resizeStartBounds.Top)
        Location = New Point(x, y)
    End Sub

    Private Sub Corner_MouseUp(sender As Object, e As MouseEventArgs)
        If Not isResizing Then Return
        isResizing = False
        TaskbarPlacementManager.CaptureUserPlacementIntent(Me)
        RaiseEvent FormResized(Size)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim shift = (keyData And Keys.Shift) = Keys.Shift
        Dim moveStep = If(shift, MOVE_STEP_FAST, MOVE_STEP)
        Dim resizeStep = If(shift, RESIZE_STEP_FAST, RESIZE_STEP)

        Select Case keyData And Keys.KeyCode
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                Select Case keyData And Keys.KeyCode
                    Case Keys.Left : Left -= moveStep
                    Case Keys.Right : Left += moveStep
                    Case Keys.Up : Top -= moveStep
                    Case Keys.Down : Top += moveStep
                End Select
                EndMove()
            Case Keys.Oemplus, Keys.Add
                ResizeYourself(Height + resizeStep)
                RaiseEvent FormResized(Size)
            Case Keys.OemMinus, Keys.Subtract
                ResizeYourself(Height - resizeStep)
                RaiseEvent FormResized(Size)
            Case Keys.Delete
                If shift Then
                    MouseEyesManager.Instance.RequestShutdown()
                Else
                    MouseEyesManager.Instance.RequestCloseForm(Me)
                End If
            Case Keys.F1
                MouseEyesManager.Instance.ShowHelpForm(Me, HelpTopic())
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Return True
    End Function

    Private Function HelpTopic() As String
        Select Case CurrentProfile?.Id
            Case "two_eyes" : Return MouseEyesManager.HELP_TOPIC_MOUSEEYES_MAIN
            Case "single_eye" : Return MouseEyesManager.HELP_TOPIC_SINGLEEYE
            Case "pointer" : Return MouseEyesManager.HELP_TOPIC_POINTER
            Case "desktop_map" : Return MouseEyesManager.HELP_TOPIC_MOUSEMAP
            Case "cpu_network" : Return MouseEyesManager.HELP_TOPIC_CPU_NETWOR_PROFILE
            Case Else : Return MouseEyesManager.HELP_TOPIC_CUSTOM_PROFILE
        End Select
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MouseEyesManager.Instance.RequestFormClose(Me, e)
        MyBase.OnFormClosing(e)
    End Sub

#End Region

#Region "Context menu"

    Public Sub RebuildContextMenu()
        profileMenu.Items.Clear()

        For Each profile In ProfileRegistry.Profiles.OrderBy(Function(p) p.IsCustom).ToList()
            If profile.IsCustom AndAlso Not profileMenu.Items.OfType(Of ToolStripSeparator)().Any() Then
                profileMenu.Items.Add(New ToolStripSeparator())
            End If
            Dim item As New ToolStripMenuItem(profile.Name) With {.Checked = profile.Id = CurrentProfile?.Id}
            AddHandler item.Click, Sub() SwitchProfile(profile)
            profileMenu.Items.Add(item)
        Next

        profileMenu.Items.Add(New ToolStripSeparator())
        profileMenu.Items.Add("Settings...", Nothing, Sub() MouseEyesManager.Instance.DisplaySettingsForm(Me))
        mnuAlwaysOnTop = New ToolStripMenuItem("Always on Top") With {.CheckOnClick = True}
        AddHandler mnuAlwaysOnTop.Click, Sub() MouseEyesManager.Instance.SetAllFormsTopMost(mnuAlwaysOnTop.Checked)
        profileMenu.Items.Add(mnuAlwaysOnTop)
        SyncAlwaysOnTopMenuItem()
        profileMenu.Items.Add("Profile Editor...", Nothing, Sub() MouseEyesManager.Instance.ShowProfileEditor())
        profileMenu.Items.Add("Profile Library...", Nothing, Sub() MouseEyesManager.Instance.ShowProfileLibrary())

        profileMenu.Items.Add(New ToolStripSeparator())
        profileMenu.Items.Add("Help", Nothing, Sub() MouseEyesManager.Instance.ShowHelpForm(Me, HelpTopic()))
        profileMenu.Items.Add("Tour", Nothing, Sub() MouseEyesManager.Instance.StartFirstRunTour(Me))
        profileMenu.Items.Add("About MouseEyes...", Nothing, Sub() ShowAbout())
        profileMenu.Items.Add("Install License...", Nothing, Sub() InstallLicense())

        profileMenu.Items.Add(New ToolStripSeparator())
        profileMenu.Items.Add("Close Window", Nothing, Sub() MouseEyesManager.Instance.RequestCloseForm(Me))
        profileMenu.Items.Add("Quit MouseEyes", Nothing, Sub() MouseEyesManager.Instance.RequestShutdown())
    End Sub

    Public Sub SyncAlwaysOnTopMenuItem()
        If mnuAlwaysOnTop IsNot Nothing Then mnuAlwaysOnTop.Checked = MouseEyesManager.Instance.AlwaysOnTop
    End Sub

    Private Sub profileMenu_Opening(sender As Object, e As ComponentModel.CancelEventArgs) Handles profileMenu.Opening
        SyncAlwaysOnTopMenuItem()
        RaiseEvent ContextMenuOpened()
    End Sub

    Private Sub SwitchProfile(profile As EyeProfileStructure)
        Dim allowed = LicensePolicy.GetRuntimeAllowedProfile(profile, LicenseManager.Instance.EffectiveState, False)
        CurrentProfile = allowed
        ApplyProfile(allowed)
    End Sub

    Private Sub ShowAbout()
        Using about As New AboutForm()
            about.ShowDialog(Me)
        End Using
    End Sub

    Private Sub InstallLicense()
        Using ofd As New OpenFileDialog With {.Title = "Install MouseEyes License"}
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim state = LicenseManager.Instance.InstallLicenseFile(ofd.FileName)
            If state IsNot Nothing AndAlso state.IsLicensed Then
                MessageBox.Show("The license was installed.", "MouseEyes", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show($"The license file is not valid ({state?.Status}).", "MouseEyes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Using
        RebuildContextMenu()
    End Sub

#End Region

End Class
