' Keyboard, mouse and toolbar-state handling for the profile editor canvas. Arrow and plus/minus
' keys are handled in ProcessCmdKey, which moves or resizes the selected drawables and copies each
' change into its ControlDefinition through SyncControlDefinitionFromDrawable; the matching KeyUp
' then records a single undo snapshot. In anchor mode a click turns the pointer position into an
' image-space anchor for every anchor target, and the arrow keys nudge the system cursor instead
' of the controls. UpdateButtonStates recomputes the enabled state of buttons, menus and the eye
' width-ratio slider from the current selection. The slider handlers resize the single selected
' eye around its center and record undo only when the interaction ends.
Imports System.Drawing.Design
Imports System.IO
Imports System.Text.Json
Imports MouseEyes.EyeConstants
Imports MouseEyes.FilePathsAndStrings
Imports MouseEyes.FormConstants
Imports MouseEyes.IniFile
Imports MouseEyes.IniSectionAbstract
Imports MouseEyes.KeyValueListAbstract

Partial Public Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract

    ''' <summary>
    ''' ProcessCmdKey sets isKeyboardMoving or isKeyboardResizing on each repeated key press, so
    ''' clearing the flag on key release produces one undo entry per burst of presses rather than
    ''' one per step.
    ''' </summary>
    Private Sub ProfileEditorForm_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Reset the text when Ctrl is released
        If Not e.Control Then
            ' The labels are restored only for a button the pointer is over, because the
            ' Ctrl-dependent label is shown only while hovering.
            If isHoveringBringToFront Then btnBringToFront.Text = BringToFrontText
            If isHoveringSendToBack Then btnSendToBack.Text = SendToBackText
        End If

        Select Case e.KeyCode
            ' Modifiers are not part of KeyCode, so a Shift+arrow release also ends a keyboard
            ' move.
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                If isKeyboardMoving Then
                    CaptureUndoState("Move via keyboard")
                    isKeyboardMoving = False
                End If
            Case Keys.Add, Keys.Oemplus, Keys.Subtract, Keys.OemMinus
                ' Finished changing size; record undo once
                If isKeyboardResizing Then
                    CaptureUndoState("Resize via keyboard")
                    isKeyboardResizing = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Reads the live modifier state instead of an event argument, so it gives the right label when
    ''' called from a hover handler. Holding Ctrl switches to the one-step label.
    ''' </summary>
    Private Sub UpdateBringToFrontButtonText()
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            btnBringToFront.Text = BringForwardText
        Else
            btnBringToFront.Text = BringToFrontText
        End If
    End Sub

    Private Sub UpdateSendToBackButtonText()
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            btnSendToBack.Text = SendBackwardText
        Else
            btnSendToBack.Text = SendToBackText
        End If
    End Sub

    ' Reset the button text when the form loses focus
    Private Sub ProfileEditorForm_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        ' KeyUp is not raised for a Ctrl release that happens while another window has focus, so
        ' both labels are forced back to their defaults here.
        btnBringToFront.Text = BringToFrontText
        btnSendToBack.Text = SendToBackText
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)

        ' Handle mouse click for setting an anchor point
        If isSettingAnchor Then
            ' Without targets there is nothing to anchor, so anchor mode is left at once.
            If anchorTargets Is Nothing OrElse anchorTargets.Count = 0 Then
                CancelAnchor(False)
                Exit Sub
            End If

            ' A click outside canvasBounds keeps anchor mode active and only shows a warning, so
            ' the user can click again.
            If canvasBounds.Contains(e.Location) Then
                Dim clickX = e.Location.X
                Dim clickY = e.Location.Y

                ' Loop through each pointer smart graphic
                For Each ks In anchorTargets
                    ' The anchor starts as the click offset from the graphic's top-left corner in
                    ' displayed pixels. When both sizes are positive, it is scaled to the image's
                    ' natural pixel size. Example: click (150,120), position (100,100), displayed
                    ' 50×50, natural 200×200 gives (50*200/50, 20*200/50) = (200,80). VB "/"
                    ' divides as Double and CInt rounds to the nearest integer.
                    Dim anchorX = clickX - ks.Position.X
                    Dim anchorY = clickY - ks.Position.Y
                    If ks.NaturalImagePixelSize.Width > 0 AndAlso ks.NaturalImagePixelSize.Height > 0 Then
                        If ks.Size.Width > 0 AndAlso ks.Size.Height > 0 Then
                            anchorX = CInt((anchorX * ks.NaturalImagePixelSize.Width) / ks.Size.Width)
                            anchorY = CInt((anchorY * ks.NaturalImagePixelSize.Height) / ks.Size.Height)
                        End If
                    End If
                    ks.Anchor = New Point(anchorX, anchorY)
                    ks.IsTrackingMouse = True

                    ' A graphic with no definition in the profile gets one created here. Its
                    ' position is stored relative to the canvas origin and its image is stored as
                    ' a file name only.
                    Dim def = CurrentProfile?.Controls?.FirstOrDefault(Function(d) d.ID = ks.ID)
                    If def Is Nothing Then
                        def = New ControlDefinition With {
                            .ID = ks.ID,
                            .Type = ControlType.SmartGraphic,
                            .Position = New Point(ks.Position.X - canvasBounds.Left, ks.Position.Y - canvasBounds.Top),
                            .Size = ks.Size,
                            .ZOrder = ks.ZOrder,
                            .Anchor = ks.Anchor,
                            .ImagePath = If(String.IsNullOrEmpty(ks.ImagePath), Nothing, Path.GetFileName(ks.ImagePath)),
                            .IsPointer = ks.IsPointer,
                            .ScaleWithForm = True
                            }
                        CurrentProfile?.Controls?.Add(def)
                    Else
                        def.Anchor = ks.Anchor
                    End If
                Next

                ' The order matters: the definitions are already updated, so the undo snapshot
                ' taken next includes the new anchors.
                MarkUnsavedChanges()
                UpdateButtonStates()
                CaptureUndoState("")
                Invalidate()
                uiTips.Hide(btnSetAnchor)
                ' End of setting anchor
                isSettingAnchor = False
                Me.Cursor = Cursors.Default
                anchorTargets = Nothing
            Else
                MessageBox.Show("Selected point is outside the canvas. Please click within the canvas area.",
                                    "Out of Bounds", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returning True marks the key as handled, so arrows and the shortcuts below don't reach child
    ''' controls or move focus. Any other key goes to the base implementation.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If selectedControls.Count > 0 Then
            ' Only Shift is split off. Ctrl+arrow therefore leaves key as a combined value that
            ' matches none of the arrow cases.
            Dim key = keyData And Not Keys.Shift
            Dim mods = keyData And Keys.Shift
            Dim moveDx As Integer = 0
            Dim moveDy As Integer = 0

            ' Map key to direction
            Select Case key
                ' A plain arrow moves 1 pixel and Shift+arrow moves 5.
                Case Keys.Left : moveDx = If(mods = Keys.Shift, -5, -1)
                Case Keys.Right : moveDx = If(mods = Keys.Shift, 5, 1)
                Case Keys.Up : moveDy = If(mods = Keys.Shift, -5, -1)
                Case Keys.Down : moveDy = If(mods = Keys.Shift, 5, 1)
            End Select

            If moveDx <> 0 OrElse moveDy <> 0 Then
                ' In anchor mode the arrows move the system cursor, so the anchor point can be
                ' placed precisely before clicking.
                If isSettingAnchor Then
                    Dim cur = Cursor.Position
                    Cursor.Position = New Point(cur.X + moveDx, cur.Y + moveDy)
                ElseIf CanMoveSelectionToOffset(moveDx, moveDy, False) Then
                    For Each ctrl In selectedControls
                        ctrl.Position = New Point(ctrl.Position.X + moveDx, ctrl.Position.Y + moveDy)
                        SyncControlDefinitionFromDrawable(ctrl)
                    Next
                End If
                isKeyboardMoving = True
                UpdateStatusBar()
                MarkUnsavedChanges()
                Return True
            End If

            ' deltaStep and deltaSign are the grow and shrink amounts: +1/-1, or +5/-5 with Shift.
            Dim deltaStep As Double = If(mods = Keys.Shift, 5, 1)
            Dim deltaSign As Double = If(mods = Keys.Shift, -5, -1)
            Select Case key
                Case Keys.Oemplus, Keys.Add
                    For Each ctrl In selectedControls
                        GroupResizeManager.ResizeDrawableFromCenter(ctrl, CInt(deltaStep), 1)
                        SyncControlDefinitionFromDrawable(ctrl)
                    Next
                    isKeyboardResizing = True
                    UpdateStatusBar()
                    MarkUnsavedChanges()
                    Invalidate()
                    Return True

                Case Keys.OemMinus, Keys.Subtract
                    For Each ctrl In selectedControls
                        GroupResizeManager.ResizeDrawableFromCenter(ctrl, CInt(deltaSign), 1)
                        SyncControlDefinitionFromDrawable(ctrl)
                    Next
                    isKeyboardResizing = True
                    UpdateStatusBar()
                    MarkUnsavedChanges()
                    Invalidate()
                    Return True
            End Select
        End If

        Select Case keyData
            Case Keys.Control Or Keys.Z
                ' These shortcuts return True even when there is nothing to act on, so the key is
                ' always consumed.
                If UndoStack.Count > 0 Then Undo()
                Return True
            Case Keys.Control Or Keys.Y
                If RedoStack.Count > 0 Then Redo()
                Return True
            Case Keys.Control Or Keys.X
                If selectedControls.Count > 0 Then mnuCut.PerformClick()
                Return True
            Case Keys.Control Or Keys.C
                If selectedControls.Count > 0 Then mnuCopy.PerformClick()
                Return True
            Case Keys.Control Or Keys.V
                ' Paste is attempted only when the clipboard holds text, because copied controls
                ' travel as text.
                If Clipboard.ContainsText(TextDataFormat.Text) Then mnuPaste.PerformClick()
                Return True
            Case Keys.Delete
                If btnDelete.Enabled Then btnDelete.PerformClick()
                Return True
            Case Keys.Escape And CBool(isSettingAnchor)
                CancelAnchor(True)
                UpdateButtonStates()
                Return True
            Case Keys.Control Or Keys.A
                ' Ctrl+A is left to the base key processing
            Case Keys.Control Or Keys.D
                chkShowDots.Checked = Not chkShowDots.Checked
                Return True
            Case Keys.Control Or Keys.Shift Or Keys.I
                ' A single inspector window is reused and is recreated only after it has been
                ' disposed. Its data is refreshed on every Ctrl+Shift+I.
                If _ProfileInspectorFormm Is Nothing OrElse _ProfileInspectorFormm.IsDisposed Then
                    _ProfileInspectorFormm = New ProfileInspectorForm(Me)
                End If
                _ProfileInspectorFormm.UpdateDebugger(CurrentProfile, UndoStack, RedoStack)
                _ProfileInspectorFormm.Show()
                _ProfileInspectorFormm.BringToFront()
                Return True
            Case Keys.F1
                MouseEyesManager.Instance.ShowHelpForm(Me, "mouseeyes-profile-editor-help")
                Return True
            Case Keys.Control Or Keys.F2
                ' Ctrl+F2 toggles debug mode, and the title bar shows whether it is active.
                If _debugLevel > 0 Then
                    Me.Text = "Profile Editor"
                    _debugLevel = 0
                Else
                    _debugLevel = PasteOffsetStep
                    Me.Text = "Profile Editor - Debug Level: " & _debugLevel.ToString()
                End If
                Return True
            Case Keys.Control Or Keys.F3
                DumpLayoutInfo()
                Return True
            Case Keys.Control Or Keys.F4
                DumpButtonSizesInfo()
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Allows an offset unless some selected control would end up entirely outside the area between
    ''' the menu strip and the status bar, or wholly inside the right-hand panel. Partial overlap
    ''' with an edge is accepted. Example: a 20×20 control at x=2 moved by dx=-5 gives Left=-3 and
    ''' Right=17 &gt; 0, so the move is allowed. When useDragStartPositions is True, offsets are
    ''' measured from the positions recorded at drag start, and a control with no recorded position
    ''' rejects the move.
    ''' </summary>
    Private Function CanMoveSelectionToOffset(dx As Integer, dy As Integer, useDragStartPositions As Boolean) As Boolean
        Dim minX As Integer = 0
        Dim minY As Integer = MenuStrip1.Bottom
        Dim maxX As Integer = Me.ClientSize.Width
        Dim maxY As Integer = StatusControl.Top

        For Each ctrl In selectedControls
            If ctrl Is Nothing Then Continue For
            Dim basePos As Point
            If useDragStartPositions Then
                If Not dragStartPositions.TryGetValue(ctrl, basePos) Then Return False
            Else
                basePos = ctrl.Position
            End If

            Dim rect = New Rectangle(basePos.X + dx, basePos.Y + dy, ctrl.Size.Width, ctrl.Size.Height)

            If rect.Right <= minX OrElse
           rect.Bottom <= minY OrElse
           rect.Left >= maxX OrElse
           rect.Top >= maxY Then
                Return False
            End If
            ' Prevent entering the right drawer region
            If pnlRightControls.Bounds.Contains(rect) Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Sub ListLoadedControls()
        ' Loop through the DrawableControls
        For Each ctrl As DrawableControlAbstract In DrawableControls
        Next
    End Sub

    ''' <summary>
    ''' Stores the global mouse position, then lets each drawable attached to a form recompute its
    ''' state before the canvas is repainted.
    ''' </summary>
    Public Overrides Sub MouseTimerTick(ByVal mousePosition As Point)
        GlobalMousePosition = mousePosition
        ' Update each smart image’s state relative to the given mouse position.
        For Each d As DrawableControlAbstract In DrawableControls
            If d.ParentForm IsNot Nothing Then
                d.Update()
            End If
        Next
        Invalidate()
    End Sub

    ''' <summary>
    ''' Updates the state of buttons and menu items based on the current control selection.
    ''' </summary>
    Private Sub UpdateButtonStates()
        ' Each enabled state below is recomputed from the current selection every time, so this
        ' must be called after any change to the selection or the z-order.
        btnSelectNext.Enabled = True
        Dim isPointer = AreSelectedControlsAllPointerSmartGraphics()
        btnSetAnchor.Enabled = isPointer
        Dim hasEyeControls As Boolean = AreSelectedControlsAllOfType(Of EyeDrawable)()
        Dim hasGraphicControls As Boolean = AreSelectedControlsAllOfType(Of SmartGraphicDrawable)()

        ' Image loading needs every selected control to be an eye or a smart graphic. Image reset
        ' additionally needs at least one of them to have an image path.
        Dim allEyeOrGraphicControls As Boolean = True
        If selectedControls.Count = 0 Then
            allEyeOrGraphicControls = False
        Else
            For Each ctrl In selectedControls
                If Not (TypeOf ctrl Is EyeDrawable OrElse TypeOf ctrl Is SmartGraphicDrawable) Then
                    allEyeOrGraphicControls = False
                    Exit For
                End If
            Next
        End If
        Dim hasImage As Boolean = False
        For Each ctrl In selectedControls
            If Not String.IsNullOrWhiteSpace(ctrl.ImagePath) Then
                hasImage = True
                Exit For
            End If
        Next
        Dim canResetImage = allEyeOrGraphicControls AndAlso hasImage

        btnLoadImage.Enabled = allEyeOrGraphicControls
        btnResetImage.Enabled = canResetImage

        ' Bring To Front / Send To Back button enable logic
        Dim canBringToFront As Boolean = False
        Dim canSendToBack As Boolean = False

        ' Only consider if at least one control selected, more than one control in profile,
        ' and not all controls in the profile are selected
        If selectedControls.Count > 0 And DrawableControls.Count > 1 And selectedControls.Count < DrawableControls.Count Then
            ' Example: z-orders 0, 1 and 2 with only the control at 2 selected disables Bring To
            ' Front but enables Send To Back, because a control can move only if it is not already
            ' at the extreme.
            Dim sortedControls = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList()
            Dim maxZ = sortedControls.Max(Function(c) c.ZOrder)
            Dim minZ = sortedControls.Min(Function(c) c.ZOrder)

            canBringToFront = selectedControls.All(Function(c) c.ZOrder < maxZ)
            canSendToBack = selectedControls.All(Function(c) c.ZOrder > minZ)
        End If

        btnBringToFront.Enabled = canBringToFront
        btnSendToBack.Enabled = canSendToBack

        If selectedControls.Count = 1 AndAlso TypeOf selectedControls(0) Is SmartGraphicDrawable Then
            Dim sm = DirectCast(selectedControls(0), SmartGraphicDrawable)
            cmbSmartDisplayMode.SelectedIndex = sm.DisplayMode
            ' The flag lets the pointer-mode checkbox handler tell a programmatic change from a
            ' user click.
            isProgrammaticPointerModeChange = True
            chkPointerMode.Checked = sm.IsPointer
            isProgrammaticPointerModeChange = False
            chkPointerMode.Enabled = True
            cmbSmartDisplayMode.Enabled = True
        Else
            cmbSmartDisplayMode.Enabled = False
            isProgrammaticPointerModeChange = True
            chkPointerMode.Enabled = False
            isProgrammaticPointerModeChange = False
        End If

        ' Enable eye-related controls only when all selected controls are EyeDrawables
        Dim hasEyeSelection As Boolean = selectedControls.Count > 0 AndAlso AreSelectedControlsAllOfType(Of EyeDrawable)()
        btnResetSquare.Enabled = hasEyeSelection
        ' Update UI for currently selected eye
        If selectedControls.Count > 0 AndAlso hasEyeSelection Then
            ' The slider works in hundredths of the width/height ratio, clamped to the slider's
            ' range. Example: width 60 and height 40 give 1.5, shown as 150 and "1.50×". Height is
            ' floored at 1 to avoid dividing by zero.
            Dim sel = DirectCast(selectedControls(0), EyeDrawable)
            Dim hh As Integer = Math.Max(1, sel.Size.Height)
            Dim rawRatio As Double = sel.Size.Width / hh
            Dim ratio = Math.Max(trkWidthRatio.Minimum / 100.0, Math.Min(trkWidthRatio.Maximum / 100.0, rawRatio))
            Dim uiVal As Integer = CInt(ratio * 100.0)
            Try
                ' isUpdatingRatioUI stops trkWidthRatio_ValueChanged from resizing the eye again
                ' while the slider is only being made to match it. Finally clears the flag even if
                ' setting Value throws.
                isUpdatingRatioUI = True
                If trkWidthRatio.Value <> uiVal Then
                    trkWidthRatio.Value = uiVal
                End If
                lblWidthRatioValue.Text = ratio.ToString("0.00") & "×"
            Finally
                isUpdatingRatioUI = False
            End Try
            trkWidthRatio.Enabled = True
            chkEyeBorder.Enabled = True
            ' Reflect current toggle (default may be False)
            chkEyeBorder.Checked = sel.DrawBorder
        Else
            trkWidthRatio.Enabled = False
            lblWidthRatioValue.Text = "—"
            chkEyeBorder.Enabled = False
        End If


        mnuCut.Enabled = selectedControls.Count > 0
        mnuCopy.Enabled = selectedControls.Count > 0
        mnuPaste.Enabled = Clipboard.ContainsText(TextDataFormat.Text)
        mnuSelectAll.Enabled = DrawableControls.Count > 0
        ' Undo is enabled only with more than one entry, so the bottom snapshot is kept as the
        ' base state.
        mnuUndo.Enabled = UndoStack.Count > 1
        mnuRedo.Enabled = RedoStack.Count > 0

        UpdateStatusBar()
    End Sub

    ''' <summary>
    ''' Returns False for an empty selection, because All would otherwise return True.
    ''' </summary>
    Private Function AreSelectedControlsAllPointerSmartGraphics() As Boolean
        If selectedControls.Count > 0 Then
            Return selectedControls.All(Function(c) TypeOf c Is SmartGraphicDrawable AndAlso DirectCast(c, SmartGraphicDrawable).IsPointer)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks if all currently selected controls are of the specified type <typeparamref name="T"/>.
    ''' </summary>
    Private Function AreSelectedControlsAllOfType(Of T As DrawableControlAbstract)() As Boolean
        ' Returns False on an empty selection for the same reason, so callers can treat True as
        ' "something selected and all of type T".
        If selectedControls.Count > 0 Then
            Return selectedControls.All(Function(c) TypeOf c Is T)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Syncs the width ratio UI to 'd' when it is the only selected control and an eye.
    ''' </summary>
    ''' <param name="d">The drawable whose size may have changed.</param>
    Public Sub SyncEyeWidthRatioUIFromDrawable(d As DrawableControlAbstract)
        ' Only the single selected eye is mirrored. Resizing any other drawable leaves the slider
        ' unchanged.
        If d Is Nothing Then Exit Sub
        If selectedControls.Count = 1 AndAlso ReferenceEquals(selectedControls(0), d) AndAlso TypeOf d Is EyeDrawable Then
            Dim s = DirectCast(d, EyeDrawable)
            Dim hh As Integer = Math.Max(1, s.Size.Height)
            Dim rawRatio As Double = s.Size.Width / hh
            ' Uses the same ratio-to-slider mapping as UpdateButtonStates, so both paths show
            ' identical values.
            Dim ratio = Math.Max(trkWidthRatio.Minimum / 100.0, Math.Min(trkWidthRatio.Maximum / 100.0, rawRatio))
            Dim uiVal As Integer = CInt(ratio * 100.0)

            Try
                isUpdatingRatioUI = True
                If trkWidthRatio.Value <> uiVal Then
                    trkWidthRatio.Value = uiVal
                End If
                lblWidthRatioValue.Text = ratio.ToString("0.00") & "×"
            Finally
                isUpdatingRatioUI = False
            End Try
        End If
    End Sub

    Private Sub trkWidthRatio_ValueChanged(sender As Object, e As EventArgs) Handles trkWidthRatio.ValueChanged
        ' This ignores slider changes made by code. It also ignores changes unless exactly one eye
        ' is selected.
        If isUpdatingRatioUI Then Exit Sub
        If selectedControls.Count <> 1 OrElse Not TypeOf selectedControls(0) Is EyeDrawable Then Exit Sub

        Dim s = DirectCast(selectedControls(0), EyeDrawable)
        Dim ratio = trkWidthRatio.Value / 100.0
        ' Snap width around center
        Dim hh As Integer = Math.Max(1, s.Size.Height)
        ' Height is kept and width becomes height × ratio, with the center preserved. Example:
        ' height 40 and ratio 1.25 give width 50; an old x of 100 with width 40 has centerX 120,
        ' so the new x is 95. Integer division rounds odd widths down.
        Dim newW As Integer = CInt(Math.Max(1, hh * ratio))
        Dim centerX As Integer = s.Position.X + (s.Size.Width \ 2)
        s.Size = New Size(newW, s.Size.Height)
        s.Position = New Point(centerX - (s.Size.Width \ 2), s.Position.Y)

        lblWidthRatioValue.Text = ratio.ToString("0.00") & "×"
        MarkUnsavedChanges()
        Invalidate()

        ' Live reflect into ControlDefinition without undo snapshot
        If CurrentProfile IsNot Nothing AndAlso CurrentProfile.Controls IsNot Nothing Then
            ' The definition is kept current on every tick without taking an undo snapshot.
            ' Snapshots are taken by the MouseUp, KeyUp and Leave handlers when the adjustment
            ' ends.
            Dim def = CurrentProfile.Controls.FirstOrDefault(Function(d) d.ID = s.ID)
            If def IsNot Nothing Then
                def.Size = s.Size
                def.Position = s.Position
                SyncControlDefinitionFromDrawable(s)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a left-button release ends a slider drag, and it records one undo entry for the whole
    ''' drag.
    ''' </summary>
    Private Sub trkWidthRatio_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' Only capture undo when a single eye is selected
        If selectedControls.Count = 1 AndAlso TypeOf selectedControls(0) Is EyeDrawable Then
            SyncControlDefinitionFromDrawable(selectedControls(0))
            CaptureUndoState("Change Width")
        End If
    End Sub

    Private Sub trkWidthRatio_KeyUp(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            ' These are the keys a trackbar uses to change its value, so each keyboard adjustment
            ' records an undo entry on release.
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down,
                 Keys.Home, Keys.End, Keys.PageUp, Keys.PageDown
                If selectedControls.Count = 1 AndAlso TypeOf selectedControls(0) Is EyeDrawable Then
                    SyncControlDefinitionFromDrawable(selectedControls(0))
                    CaptureUndoState("Change Width")
                End If
        End Select
    End Sub

    Private Sub trkWidthRatio_Leave(sender As Object, e As EventArgs)
        ' Final safety: capture once when focus leaves, if a single eye was adjusted
        If selectedControls.Count = 1 AndAlso TypeOf selectedControls(0) Is EyeDrawable Then
            CaptureUndoState("Change Width")
        End If
    End Sub

    ''' <summary>
    ''' Each selected eye keeps its height and center X, and its width becomes the height. Example:
    ''' 60×40 at x=100 has centerX 130 and becomes 40×40 at x=110.
    ''' </summary>
    Private Sub btnResetSquare_Click(sender As Object, e As EventArgs) Handles btnResetSquare.Click
        Dim selectedEyes = selectedControls.OfType(Of EyeDrawable)().ToList()
        If selectedEyes.Count = 0 Then Exit Sub

        For Each eye In selectedEyes
            ' Treat Height as the base and force width=height (square), anchored at center
            Dim newSize As Integer = Math.Max(1, eye.Size.Height)
            Dim centerX As Integer = eye.Position.X + (eye.Size.Width \ 2)
            eye.Size = New Size(newSize, newSize)
            eye.Position = New Point(centerX - (eye.Size.Width \ 2), eye.Position.Y)
            SyncControlDefinitionFromDrawable(eye)
        Next

        ' The slider and the border checkbox are enabled only for a single selected eye. With
        ' several eyes selected they are disabled.
        If selectedEyes.Count = 1 Then
            trkWidthRatio.Enabled = True
            trkWidthRatio.Value = PasteOffsetMax
            lblWidthRatioValue.Text = "1.00×"
            chkEyeBorder.Enabled = True
            chkEyeBorder.Checked = selectedEyes(0).DrawBorder
        Else
            trkWidthRatio.Enabled = False
            lblWidthRatioValue.Text = "—"
            chkEyeBorder.Enabled = False
        End If

        MarkUnsavedChanges()
        Invalidate()
        ' The undo snapshot comes last so it records the squared sizes and the synced definitions.
        CaptureUndoState("Reset Square")
    End Sub

    ''' <summary>
    ''' Copies a drawable's current state into the profile definition with the same ID. It does
    ''' nothing when there is no profile, no control list or no matching definition. Position is
    ''' stored relative to the canvas origin, so a drawable at (130,90) on a canvas starting at
    ''' (10,30) is saved as (120,60).
    ''' </summary>
    Friend Sub SyncControlDefinitionFromDrawable(ctrl As DrawableControlAbstract)
        If CurrentProfile Is Nothing OrElse CurrentProfile.Controls Is Nothing Then Return
        Dim def = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = ctrl.ID)
        If def Is Nothing Then Return

        Dim relX As Integer = ctrl.Position.X - canvasBounds.Left
        Dim relY As Integer = ctrl.Position.Y - canvasBounds.Top
        def.Position = New Point(relX, relY)
        def.Size = ctrl.Size
        def.Anchor = ctrl.Anchor
        def.MaintainAspectRatio = ctrl.MaintainAspectRatio

        ' After the common fields, only the fields belonging to the drawable's own type are
        ' copied. Eye pupil size and image scale pass through the EyeConstants normalizers before
        ' being saved.
        If TypeOf ctrl Is SmartGraphicDrawable Then
            Dim s = DirectCast(ctrl, SmartGraphicDrawable)
            def.IsPointer = s.IsPointer
            def.SmartDisplayMode = s.DisplayMode
        ElseIf TypeOf ctrl Is CpuNetworkGaugeDrawable Then
            Dim g = DirectCast(ctrl, CpuNetworkGaugeDrawable)
            def.RefreshMs = g.RefreshMs
        ElseIf TypeOf ctrl Is EyeDrawable Then
            Dim e = DirectCast(ctrl, EyeDrawable)
            def.PupilSize = EyeConstants.NormalizePupilSize(e.PupilSizeFactor)
            def.EyeImageScale = EyeConstants.NormalizeEyeImageScale(e.EyeImageScale)
            def.DrawBorder = e.DrawBorder
            def.ImagePath = e.ImagePath
            def.SourceImagePath = e.SourceImagePath
        End If
    End Sub

End Class
