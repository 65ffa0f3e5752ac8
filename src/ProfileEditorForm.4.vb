' Handles mouse and button input on the profile canvas: rubber-band selection, dragging the
' selection (a Ctrl-drag duplicates it once per drag), Shift-hover resize handles, anchor-setting
' mode for pointer smart graphics, stepping the selection through z order, and z-order changes.
' Drawables and their ControlDefinitions in CurrentProfile.Controls are kept in step: positions go
' back through SyncControlDefinitionFromDrawable, and z orders are matched by ID and renumbered
' 0..n-1. A drag needs isDraggingControls, dragStartMousePos and a dragStartPositions entry per
' selected drawable to be set before OnMouseMove runs; OnMouseUp clears that map and, if anything
' moved, ends the drag and records one undo step.
Partial Public Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If isRubberbandSelecting Then
            Dim currentPos As Point = e.Location
            ' Min/Max normalise the corners so the rectangle has a positive size in any drag
            ' direction, e.g. start (50,40) and cursor (20,60) give left 20, top 40, right 50,
            ' bottom 60.
            rubberbandRect = Rectangle.FromLTRB(
                Math.Min(rubberbandStart.X, currentPos.X),
                Math.Min(rubberbandStart.Y, currentPos.Y),
                Math.Max(rubberbandStart.X, currentPos.X),
                Math.Max(rubberbandStart.Y, currentPos.Y))
            Invalidate()
        End If

        If isDraggingControls AndAlso e.Button = MouseButtons.Left Then
            ' The delta is measured from the drag's starting mouse position, not the previous
            ' move, and is added to each drawable's stored start position, so positions never
            ' build up rounding or missed-event errors.
            Dim deltaX As Integer = e.X - dragStartMousePos.X
            Dim deltaY As Integer = e.Y - dragStartMousePos.Y

            ' If the offset is refused, the handler returns at once, so the rest of this move
            ' (hover handles and status bar) is skipped as well.
            If Not CanMoveSelectionToOffset(deltaX, deltaY, True) Then
                Return
            End If

            ' Any real movement cancels a pending Ctrl-click toggle-off, so Ctrl-clicking a
            ' selected control and then dragging keeps it selected.
            If deltaX <> 0 OrElse deltaY <> 0 Then
                dragHasMoved = True
                pendingCtrlToggleOffArmed = False
                pendingCtrlToggleOff = Nothing
            End If

            ' Duplication happens at most once per drag: ctrlDragHasDuplicated stays set until
            ' StopControlDrag. Ctrl is read from the live keyboard state, so pressing it partway
            ' through a drag still duplicates.
            If Not ctrlDragHasDuplicated AndAlso dragHasMoved Then

                If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                    ctrlDragHasDuplicated = True
                    ctrlDragOriginalSelection = selectedControls.ToList
                    Dim newCtrlDragSelection = DuplicateSelectionForCtrlDrag()
                    ' The start map is rebuilt from the duplicates, so from here on only the new
                    ' drawables follow the mouse; each is moved by the full delta from the
                    ' position it was created at, and the originals stay where they were.
                    dragStartPositions.Clear()
                    For Each newDrawable In newCtrlDragSelection
                        dragStartPositions(newDrawable) = newDrawable.Position
                    Next
                End If

            End If

            ' Selected drawables with no start entry are left in place.
            For Each drawable In selectedControls
                If dragStartPositions.ContainsKey(drawable) Then
                    Dim startPos = dragStartPositions(drawable)
                    drawable.Position = New Point(startPos.X + deltaX, startPos.Y + deltaY)
                    SyncControlDefinitionFromDrawable(drawable)
                End If
            Next
            lastDragMousePos = e.Location
            Invalidate()
        End If

        If Not groupResizeMgr Is Nothing Then
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                ' With no selection, any control can show handles; with a selection, only selected
                ' controls can. In both cases the highest ZOrder containing the cursor wins.
                If selectedControls.Count = 0 Then
                    ' No selection - find topmost control under cursor
                    Dim topmostControl = DrawableControls.OrderByDescending(Function(c) c.ZOrder).FirstOrDefault(Function(c) c.Bounds.Contains(e.Location))
                    If Not topmostControl Is Nothing Then
                        groupResizeMgr.ShowHandlesFor(topmostControl)
                    Else
                        groupResizeMgr.HideHandles()
                    End If
                Else
                    ' Has selection - find topmost selected control under cursor
                    Dim topmostSelected = selectedControls.OrderByDescending(Function(c) c.ZOrder).FirstOrDefault(Function(c) c.Bounds.Contains(e.Location))
                    If Not topmostSelected Is Nothing Then
                        groupResizeMgr.ShowHandlesFor(topmostSelected)
                    Else
                        groupResizeMgr.HideHandles()
                    End If
                End If
            Else
                ' Handles are shown only while Shift is held; releasing it hides them on the next
                ' mouse move.
                groupResizeMgr.HideHandles()
            End If
        End If

        UpdateStatusBar()

    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' The rubber band replaces the selection rather than adding to it, and a control counts if
        ' the band only partly overlaps it, e.g. a band (0,0)-(10,10) selects a control at (8,8)
        ' of size 20x20.
        If isRubberbandSelecting Then
            selectedControls.Clear()
            For Each drawable In DrawableControls
                Dim controlBounds = New Rectangle(drawable.Position, drawable.Size)
                If rubberbandRect.IntersectsWith(controlBounds) Then
                    selectedControls.Add(drawable)
                End If
            Next
            isRubberbandSelecting = False
            rubberbandRect = Rectangle.Empty
            UpdateButtonStates()
            Invalidate()
        End If

        ' The start map is cleared on every mouse up, whether or not a drag took place.
        dragStartPositions.Clear()
        ' A click that never moved records no undo step and does not mark the profile as changed.
        If isDraggingControls AndAlso dragHasMoved Then
            StopControlDrag()
            hasUnsavedChanges = True
            CaptureUndoState("Move")
        End If

        ' If we armed a potential toggle-off but didn't actually drag, execute the toggle-off now
        If pendingCtrlToggleOffArmed AndAlso pendingCtrlToggleOff IsNot Nothing Then
            If Not dragHasMoved AndAlso selectedControls.Contains(pendingCtrlToggleOff) Then
                selectedControls.Remove(pendingCtrlToggleOff)
            End If
            pendingCtrlToggleOffArmed = False
            pendingCtrlToggleOff = Nothing
            UpdateButtonStates()
            Invalidate()
        End If

        ' Always hide handles on mouse up when group resize manager exists
        If Not groupResizeMgr Is Nothing Then
            groupResizeMgr.HideHandles()
        End If

    End Sub

    ''' <summary>
    ''' Expects a point in client coordinates. Returns True for points outside the client area or
    ''' over the right-hand panel, either status control or the menu strip.
    ''' </summary>
    Private Function IsInStopRegion(pt As Point) As Boolean
        Dim canvasRect As New Rectangle(Point.Empty, Me.ClientSize)
        If Not canvasRect.Contains(pt) Then Return True
        If Not pnlRightControls Is Nothing AndAlso pnlRightControls.Bounds.Contains(pt) Then Return True
        If Not StatusControl Is Nothing AndAlso StatusControl.Bounds.Contains(pt) Then Return True
        If Not StatusProfile Is Nothing AndAlso StatusProfile.Bounds.Contains(pt) Then Return True
        If Not MenuStrip1 Is Nothing AndAlso MenuStrip1.Bounds.Contains(pt) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Resets every drag flag, releases mouse capture and forgets the pre-duplication selection, so
    ''' the next drag starts clean.
    ''' </summary>
    Private Sub StopControlDrag()
        isDraggingControls = False
        dragStartPositions.Clear()
        Capture = False
        ctrlDragHasDuplicated = False
        ctrlDragOriginalSelection = Nothing
    End Sub

    ''' <summary>
    ''' Returns the new drawables and makes them the selection; returns an empty list when nothing
    ''' is selected or there is no current profile.
    ''' </summary>
    Private Function DuplicateSelectionForCtrlDrag() As List(Of DrawableControlAbstract)
        Dim newDrawables As New List(Of DrawableControlAbstract)()
        If selectedControls Is Nothing OrElse selectedControls.Count = 0 Then
            Return newDrawables
        End If
        If CurrentProfile Is Nothing Then Return newDrawables
        If CurrentProfile.Controls Is Nothing Then CurrentProfile.Controls = New List(Of ControlDefinition)()

        ' Duplicating in ascending ZOrder keeps the copies in the same relative stacking, all
        ' above every existing control, e.g. existing z 0..4 with selected z 1 and 3 gives the
        ' copies z 5 and 6.
        Dim toDuplicate As List(Of DrawableControlAbstract) = selectedControls.OrderBy(Function(c) c.ZOrder).ToList()

        Dim nextZIndex As Integer = 0
        If DrawableControls IsNot Nothing AndAlso DrawableControls.Count > 0 Then
            nextZIndex = DrawableControls.Max(Function(c) c.ZOrder) + 1
        End If

        For Each drawable In toDuplicate
            Dim sourceDef = GetControlDefinition(drawable)
            ' When a drawable has no definition, one is built from it. The type comes from the
            ' drawable's class name with "Drawable" removed, and Enum.Parse throws if that name is
            ' not a ControlType member. The position is made relative to canvasBounds.
            If sourceDef Is Nothing Then
                ' Build a definition from the drawable
                Dim tempDef As New ControlDefinition() With {
                        .ID = drawable.ID,
                        .Type = CType([Enum].Parse(GetType(ControlType), drawable.GetType.Name.Replace("Drawable", "")), ControlType),
                        .Position = New Point(drawable.Position.X - canvasBounds.Left, drawable.Position.Y - canvasBounds.Top),
                        .Size = drawable.Size,
                        .ZOrder = drawable.ZOrder,
                        .ImagePath = drawable.ImagePath,
                        .SourceImagePath = drawable.SourceImagePath,
                        .Anchor = drawable.Anchor,
                        .MaintainAspectRatio = drawable.MaintainAspectRatio,
                        .ScaleWithForm = True
                    }
                sourceDef = tempDef
                ' Infer pointer mode for smart graphics
                If TypeOf drawable Is SmartGraphicDrawable Then
                    sourceDef.IsPointer = DirectCast(drawable, SmartGraphicDrawable).IsPointer
                End If
            End If

            Dim newDef As ControlDefinition = sourceDef
            newDef.ID = GetNextAvailableControlID()
            newDef.ZOrder = nextZIndex
            ' The counter moves on even when CreateDrawableFromDefinition returns Nothing below,
            ' so a skipped control leaves a gap in the z values.
            nextZIndex += 1

            ' Only drawables that were actually created are added to the drawable list, the
            ' profile and the returned list.
            Dim newDrawable = CreateDrawableFromDefinition(newDef)
            If Not newDrawable Is Nothing Then
                m_drawableControls.Add(newDrawable)
                CurrentProfile.Controls.Add(newDef)
                newDrawables.Add(newDrawable)
            End If
        Next

        selectedControls.Clear()
        selectedControls.AddRange(newDrawables)

        MarkUnsavedChanges()
        UpdateButtonStates()
        Invalidate()
        Return newDrawables
    End Function

    Private Sub btnAnchor_Click(sender As Object, e As EventArgs) Handles btnSetAnchor.Click
        ' Anchor mode starts only when every selected control is a pointer smart graphic;
        ' otherwise the button cancels any anchor mode in progress, restoring tracking.
        If AreSelectedControlsAllPointerSmartGraphics() Then
            ' Activate anchor-setting mode.
            anchorTargets = selectedControls.OfType(Of SmartGraphicDrawable).ToList
            For Each target In anchorTargets
                ' Tracking is turned off so the graphics stay still while the user picks the
                ' anchor point; CancelAnchor turns it back on.
                target.IsTrackingMouse = False  ' Disable motion tracking during anchor setting
            Next
            isSettingAnchor = True

            Me.Cursor = Cursors.Cross
            ' Display a tooltip over the btnSetAnchor control.
            uiTips.Show("Click anywhere on the canvas to set the anchor point for the selected SmartGraphic controls. Press ESC to cancel.", btnSetAnchor, btnSetAnchor.Width \ 2, btnSetAnchor.Height \ 2, 4000)

            ' Ensure the form has focus to capture keyboard events.
            Me.Focus()
            ' Force activation if necessary.
            If Not Me.Focused Then Me.Activate()

            ' These buttons stay disabled while the anchor is being chosen, so the selection and
            ' its properties cannot change in the meantime.
            btnSelectNext.Enabled = False
            btnLoadImage.Enabled = False
            btnDelete.Enabled = False
            btnBringToFront.Enabled = False
            btnSendToBack.Enabled = False
            cmbSmartDisplayMode.Enabled = False
            ' The flag is raised only around the Enabled change, so any handler that checks it can
            ' tell this change from a user action.
            isProgrammaticPointerModeChange = True
            chkPointerMode.Enabled = False
            isProgrammaticPointerModeChange = False
        Else
            CancelAnchor(True)
        End If
    End Sub

    ''' <summary>
    ''' Passing False leaves mouse tracking off on the targets. The tooltip is hidden on both the
    ''' form and the button, because either one may be showing it.
    ''' </summary>
    Private Sub CancelAnchor(Optional ByVal restoreTracking As Boolean = True)

        isSettingAnchor = False
        Me.Cursor = Cursors.Default
        If restoreTracking AndAlso anchorTargets IsNot Nothing Then
            For Each target In anchorTargets
                target.IsTrackingMouse = True
            Next
        End If
        uiTips.Hide(Me)
        uiTips.Hide(btnSetAnchor)
        anchorTargets = Nothing  ' Clear the targets list
    End Sub

    ''' <summary>
    ''' Steps the selection upward through z order and wraps around to the lowest control.
    ''' </summary>
    Private Sub btnSelectNext_Click(sender As Object, e As EventArgs) Handles btnSelectNext.Click
        If DrawableControls Is Nothing OrElse DrawableControls.Count = 0 Then Return

        Dim sortedControls = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList()

        Dim newIndex As Integer = -1

        ' The highest z position of any selected control is the starting point; with no selection
        ' the index stays -1, so the lowest control is chosen.
        If selectedControls.Count > 0 Then
            ' Find the highest index of currently selected controls in sortedControls
            Dim maxSelectedIndex As Integer = -1
            For Each selected In selectedControls
                Dim idx = sortedControls.IndexOf(selected)
                If idx > maxSelectedIndex Then maxSelectedIndex = idx
            Next
            newIndex = maxSelectedIndex
        End If

        ' Move to the next control up, wrapping around to the lowest
        newIndex = (newIndex + 1) Mod sortedControls.Count
        Dim nextControl = sortedControls(newIndex)

        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
            ' Shift+Click: add the next available control to the existing selection
            Dim addCandidateIndex As Integer = newIndex
            Dim addedSomething As Boolean = False

            ' The search starts one past newIndex and reaches newIndex itself last. With 4
            ' controls and position 1 selected, newIndex is 2 and the candidates are 3, 0, 1 and 2
            ' in that order. If every control is already selected, nothing is added.
            For i As Integer = 1 To sortedControls.Count
                addCandidateIndex = (newIndex + i) Mod sortedControls.Count
                Dim candidate = sortedControls(addCandidateIndex)
                If Not selectedControls.Contains(candidate) Then
                    selectedControls.Add(candidate)
                    addedSomething = True
                    Exit For
                End If
            Next

            UpdateButtonStates()
            Invalidate()
        Else
            ' Regular click: select only the next control
            selectedControls.Clear()
            selectedControls.Add(nextControl)
            UpdateButtonStates()
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' A plain click sends the selection to the back. With Ctrl held it moves each selected control
    ''' one step down instead.
    ''' </summary>
    Private Sub btnSendToBack_Click(sender As Object, e As EventArgs) Handles btnSendToBack.Click
        If selectedControls Is Nothing OrElse selectedControls.Count = 0 Then Return
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            MoveSelectedControlZOrderUp()
        Else
            MoveSelectedControlToBack()
        End If
        Invalidate()
        UpdateButtonStates()
        MarkUnsavedChanges()
    End Sub

    ''' <summary>
    ''' A plain click brings the selection to the front. With Ctrl held it moves each selected
    ''' control one step up instead.
    ''' </summary>
    Private Sub btnBringToFront_Click(sender As Object, e As EventArgs) Handles btnBringToFront.Click
        If selectedControls Is Nothing OrElse selectedControls.Count = 0 Then Return
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            MoveSelectedControlZOrderDown()
        Else
            MoveSelectedControlToFront()
        End If
        Invalidate()
        UpdateButtonStates()
        MarkUnsavedChanges()
    End Sub

    Private Sub MoveSelectedControlToFront()
        ' Unselected controls keep their order and selected ones follow in selection order, not z
        ' order. Example: A0 B1 C2 D3 with selection [C, A] becomes B0 D1 C2 A3. Z values are then
        ' renumbered without gaps, and each definition is matched by ID.
        Dim layoutAfterMove = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList.Except(selectedControls).ToList.Concat(selectedControls).ToList

        For zIndex As Integer = 0 To layoutAfterMove.Count - 1
            layoutAfterMove(zIndex).ZOrder = zIndex
            Dim definition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = layoutAfterMove(zIndex).ID)
            If Not definition Is Nothing Then
                definition.ZOrder = zIndex
            End If
        Next
        CaptureUndoState(BringToFrontText)
    End Sub

    Private Sub MoveSelectedControlToBack()
        Dim layoutAfterMove = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList.Except(selectedControls).ToList

        ' Selected controls go first, in selection order, below all unselected controls, which
        ' keep their relative order.
        layoutAfterMove = selectedControls.Concat(layoutAfterMove).ToList

        For zIndex As Integer = 0 To layoutAfterMove.Count - 1
            layoutAfterMove(zIndex).ZOrder = zIndex
            Dim definition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = layoutAfterMove(zIndex).ID)
            If Not definition Is Nothing Then
                definition.ZOrder = zIndex
            End If
        Next
        CaptureUndoState(SendToBackText)
    End Sub

    Private Sub MoveSelectedControlZOrderUp()
        ' Rearranges Z-Order for all  selected controls: each selected control swaps with the drawable below it
        ' Selected controls only swap with non-selected drawables (mutual rearrangement is suppressed)

        ' Process from second-lowest to highest to avoid double-swapping
        Dim sortedControls As List(Of DrawableControlAbstract) = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList()
        ' The snapshot list is not reordered after a swap, so a selected control that has just
        ' moved down is seen as selected and is not swapped again. Example: A0 B1(sel) C2 D3(sel)
        ' gives B0 A1 D2 C3.
        For i As Integer = 1 To sortedControls.Count - 1
            Dim currentDrawable As DrawableControlAbstract = sortedControls(i)
            Dim drawableBelow As DrawableControlAbstract = sortedControls(i - 1)

            If selectedControls.Contains(currentDrawable) AndAlso Not selectedControls.Contains(drawableBelow) Then
                ' Swap Z-orders (drawables only swap if directly in contact)
                Dim tempZOrder As Integer = currentDrawable.ZOrder
                currentDrawable.ZOrder = drawableBelow.ZOrder
                drawableBelow.ZOrder = tempZOrder

                ' Also update ControlDefinitions
                Dim currentDef As ControlDefinition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = currentDrawable.ID)
                Dim belowDef As ControlDefinition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = drawableBelow.ID)
                ' The definitions are swapped only when both are found by ID; the renumbering
                ' below still brings every found definition in line with its drawable.
                If Not currentDef Is Nothing AndAlso Not belowDef Is Nothing Then
                    Dim tempDefZOrder As Integer = currentDef.ZOrder
                    currentDef.ZOrder = belowDef.ZOrder
                    belowDef.ZOrder = tempDefZOrder
                End If
            End If
        Next

        ' Renumbering to 0..n-1 by current order removes gaps or duplicate z values left by
        ' earlier operations.
        Dim layoutAfterMove = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList

        For zIndex As Integer = 0 To layoutAfterMove.Count - 1
            layoutAfterMove(zIndex).ZOrder = zIndex
            Dim definition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = layoutAfterMove(zIndex).ID)
            If Not definition Is Nothing Then
                definition.ZOrder = zIndex
            End If
        Next

        CaptureUndoState(BringForwardText)
    End Sub

    Private Sub MoveSelectedControlZOrderDown()
        ' Rearranges Z-Order for all selected controls: each selected control swaps with the drawable above it
        ' Selected drawables only swap with non-selected drawables (mutual rearrangement is suppressed)

        ' Process from second-highest to lowest to avoid double-swapping
        Dim sortedControls As List(Of DrawableControlAbstract) = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList()
        ' This mirrors the downward step, scanning from the top down, so a control that has just
        ' moved up is not swapped twice. Example: A0(sel) B1 C2(sel) D3 gives B0 A1 D2 C3.
        For i As Integer = sortedControls.Count - 2 To 0 Step -1
            Dim currentDrawable As DrawableControlAbstract = sortedControls(i)
            Dim drawableAbove As DrawableControlAbstract = sortedControls(i + 1)

            If selectedControls.Contains(currentDrawable) AndAlso Not selectedControls.Contains(drawableAbove) Then
                ' Swap Z-orders (drawables only swap if directly in contact)
                Dim tempZOrder As Integer = currentDrawable.ZOrder
                currentDrawable.ZOrder = drawableAbove.ZOrder
                drawableAbove.ZOrder = tempZOrder

                ' Also update ControlDefinitions
                Dim currentDef As ControlDefinition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = currentDrawable.ID)
                Dim aboveDef As ControlDefinition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = drawableAbove.ID)
                If Not currentDef Is Nothing AndAlso Not aboveDef Is Nothing Then
                    Dim tempDefZOrder As Integer = currentDef.ZOrder
                    currentDef.ZOrder = aboveDef.ZOrder
                    aboveDef.ZOrder = tempDefZOrder
                End If
            End If
        Next

        Dim layoutAfterMove = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList

        For zIndex As Integer = 0 To layoutAfterMove.Count - 1
            layoutAfterMove(zIndex).ZOrder = zIndex
            Dim definition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = layoutAfterMove(zIndex).ID)
            If Not definition Is Nothing Then
                definition.ZOrder = zIndex
            End If
        Next
        CaptureUndoState(SendBackwardText)
    End Sub

    Private Sub btnBringToFront_MouseEnter(sender As Object, e As EventArgs) Handles btnBringToFront.MouseEnter
        ' The hover flag lets KeyDown refresh the label while the pointer is over the button.
        isHoveringBringToFront = True
        UpdateBringToFrontButtonText()
    End Sub

    Private Sub btnBringToFront_MouseLeave(sender As Object, e As EventArgs) Handles btnBringToFront.MouseLeave
        isHoveringBringToFront = False
        ' Leaving the button always restores the plain label, whatever the Ctrl state.
        btnBringToFront.Text = BringToFrontText
    End Sub

    Private Sub btnSendToBack_MouseEnter(sender As Object, e As EventArgs) Handles btnSendToBack.MouseEnter
        isHoveringSendToBack = True
        UpdateSendToBackButtonText()
    End Sub

    Private Sub btnSendToBack_MouseLeave(sender As Object, e As EventArgs) Handles btnSendToBack.MouseLeave
        isHoveringSendToBack = False
        btnSendToBack.Text = SendToBackText
    End Sub

    Private Sub ProfileEditorForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Pressing Ctrl while hovering relabels the button at once, so the text shows the one-step
        ' action that a Ctrl-click performs.
        If e.Control Then
            If isHoveringBringToFront Then UpdateBringToFrontButtonText()
            If isHoveringSendToBack Then UpdateSendToBackButtonText()
        End If
    End Sub

End Class
