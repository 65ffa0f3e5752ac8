Imports System.Text.Json

Partial Public Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract

#Region "Profile Edit Properties"

#End Region

#Region "Clipboard"

    Private Sub mnuPaste_Click(sender As Object, e As EventArgs) Handles mnuPaste.Click
        If Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
            Dim sJson As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            Dim pastedDefs As List(Of ControlDefinition) = Nothing

            Try
                pastedDefs = DeserializeControlsFromJson(sJson)
            Catch ex As Exception
                MessageBox.Show("Clipboard data is not valid MouseEyes controls.",
                                "Paste Error",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Return
            End Try

            ' An empty or null paste returns before the offset advances, so it does not shift the
            ' cascade.
            If pastedDefs Is Nothing OrElse pastedDefs.Count = 0 Then Return

            ' Step the offset, then reset it next time if it's reached the max
            lastPasteOffset += PasteOffsetStep
            ' Successive pastes land 10, 20, … 100 px from the source, and the eleventh wraps back
            ' to 10.
            If lastPasteOffset > PasteOffsetMax Then lastPasteOffset = PasteOffsetStep

            selectedControls.Clear()

            For Each def In pastedDefs
                ' -----------------------------
                ' LOCATION / ZORDER ON PASTE
                ' -----------------------------
                def.ID = GetNextAvailableControlID()
                def.Position = New Point(def.Position.X + lastPasteOffset, def.Position.Y + lastPasteOffset)
                ' An empty canvas starts at 0; otherwise each pasted control goes one above the
                ' highest ZOrder present.
                def.ZOrder = If(DrawableControls.Count = 0, 0, DrawableControls.Max(Function(c) c.ZOrder) + 1)

                Dim drawable As DrawableControlAbstract = CreateDrawableFromDefinition(def)

                m_drawableControls.Add(drawable)
                If CurrentProfile.Controls Is Nothing Then CurrentProfile.Controls = New List(Of ControlDefinition)() ' Defensive, but should have been instantiated earlier
                CurrentProfile.Controls.Add(def)
                selectedControls.Add(drawable)
            Next

            MarkUnsavedChanges()
            Invalidate()

            UpdateButtonStates()
            CaptureUndoState()
        End If
    End Sub

#End Region

#Region "Toolstrip Editing"

    Private Sub mnuSelectAll_Click(sender As Object, e As EventArgs) Handles mnuSelectAll.Click
        selectedControls.Clear()

        For Each ctrl As DrawableControlAbstract In DrawableControls
            selectedControls.Add(ctrl)
        Next

        UpdateButtonStates()
        Invalidate()

        UpdateButtonStates()
    End Sub

    ''' <summary>
    ''' Captures the current state of the canvas and control settings, 
    ''' unless it matches the top value on the stack
    ''' </summary>
    ''' <param name="sAction">String for debug text. Currently unused.</param>
    Friend Sub CaptureUndoState(Optional sAction As String = "")
        Dim serialized As String = JsonSerializer.Serialize(CurrentProfile, JsonOptions)

        ' The top of UndoStack always holds the current state. An unchanged profile is not pushed
        ' again, so redo history survives no-op captures.
        If UndoStack.Count = 0 OrElse UndoStack.Peek() <> serialized Then
            UndoStack.Push(serialized)

            If UndoStack.Count > MaxUndoLevels Then
                ' Trim oldest states
                UndoStack = New Stack(Of String)(UndoStack.Take(MaxUndoLevels).Reverse())
            End If

            RedoStack.Clear() ' New action invalidates redo history
        End If

        ' Debugger update
        If _ProfileInspectorFormm IsNot Nothing Then
            _ProfileInspectorFormm.UpdateDebugger(CurrentProfile, UndoStack, RedoStack)
            If _ProfileInspectorFormm.numUndoIndex.Value = 2 AndAlso UndoStack.Count > 1 Then
                ' If we are going from a non-recent index back to 2 (can this even happen?), also change it to 2
                _ProfileInspectorFormm.numUndoIndex.Value = 2
            End If
        End If

        UpdateProfileInfoBar()
    End Sub

    Public Sub Undo()
        ' The bottom entry is the saved or loaded baseline and is never popped, so undo stops when
        ' one entry remains.
        If UndoStack.Count > 1 Then
            ' Get the latest state in the undo stack
            RedoStack.Push(JsonSerializer.Serialize(CurrentProfile, JsonOptions))
            UndoStack.Pop()

            ' Peek the one before latest because the latest is torn down
            Dim prevJson As String = UndoStack.Peek()
            Dim prevProfile As EyeProfileStructure = JsonSerializer.Deserialize(Of EyeProfileStructure)(prevJson, JsonOptions)

            ' Backfill nulls
            If String.IsNullOrEmpty(prevProfile.Name) Then prevProfile.Name = If(CurrentProfile?.Name, "Untitled Profile")
            If String.IsNullOrEmpty(prevProfile.Id) Then prevProfile.Id = If(CurrentProfile?.Id, Guid.NewGuid().ToString())
            CurrentProfile = prevProfile

            ' Rebuild canvas
            ApplyProfileEditor(CurrentProfile)
            selectedControls.Clear()
            UpdateButtonStates()

            ' Debugger update
            If _ProfileInspectorFormm IsNot Nothing Then
                _ProfileInspectorFormm.UpdateDebugger(CurrentProfile, UndoStack, RedoStack)
            End If

        End If

        ' NOTE: Marking unsaved changes here breaks the "undo to last saved" test case

        If UndoStack.Count = 1 Then
            ' Special case to say we're back to the last saved or loaded state
            hasUnsavedChanges = False
            UpdateStatusBar()
            UpdateProfileInfoBar()
        End If

    End Sub

    Public Sub Redo()
        If RedoStack.Count > 0 Then
            ' Get the next one in the redo stack
            Dim nextJson As String = RedoStack.Pop()
            ' Pushing the redone state keeps the undo top equal to the current profile.
            UndoStack.Push(nextJson)

            Dim nextProfile As EyeProfileStructure = JsonSerializer.Deserialize(Of EyeProfileStructure)(nextJson, JsonOptions)

            ' Backfill nulls
            If String.IsNullOrEmpty(nextProfile.Name) Then nextProfile.Name = If(CurrentProfile?.Name, "Untitled Profile")
            If String.IsNullOrEmpty(nextProfile.Id) Then nextProfile.Id = If(CurrentProfile?.Id, Guid.NewGuid().ToString())
            CurrentProfile = nextProfile

            ' Rebuild canvas
            ApplyProfileEditor(CurrentProfile)
            selectedControls.Clear()

            ' Debugger update
            If _ProfileInspectorFormm IsNot Nothing Then
                _ProfileInspectorFormm.UpdateDebugger(CurrentProfile, UndoStack, RedoStack)
            End If

            MarkUnsavedChanges()
        End If
    End Sub

    Private Sub mnuUndo_Click(sender As Object, e As EventArgs) Handles mnuUndo.Click
        Undo()
    End Sub

    Private Sub mnuRedo_Click(sender As Object, e As EventArgs) Handles mnuRedo.Click
        Redo()
    End Sub

#End Region

#Region "Right Toolbar Items"

    ''' <summary>
    ''' SelectionChangeCommitted fires only on user changes, so programmatic selection does not add
    ''' undo entries.
    ''' </summary>
    Private Sub cmbSmartDisplayMode_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cmbSmartDisplayMode.SelectionChangeCommitted
        If selectedControls.Count = 1 AndAlso TypeOf selectedControls(0) Is SmartGraphicDrawable Then
            Dim graphic As SmartGraphicDrawable = DirectCast(selectedControls(0), SmartGraphicDrawable)
            ' Combo item order must match the SmartGraphicDisplayMode values, because the index is
            ' cast directly.
            graphic.DisplayMode = CType(cmbSmartDisplayMode.SelectedIndex, SmartGraphicDisplayMode)
            ' Undo snapshots serialize CurrentProfile rather than the drawables, so the definition
            ' must be synced before CaptureUndoState.
            SyncControlDefinitionFromDrawable(graphic)
            MarkUnsavedChanges()
            CaptureUndoState()
            Invalidate()
            UpdatecmbSmartDisplayModeTip()
        End If
    End Sub

    Private Sub UpdatecmbSmartDisplayModeTip()
        ' Other indices leave the previous tooltip in place.
        Select Case cmbSmartDisplayMode.SelectedIndex
            Case 0
                uiTips.SetToolTip(cmbSmartDisplayMode, $"Select when the graphic will display. For the ""{cmbSmartDisplayMode.Items(0).ToString}"" setting, this image will always display, regardless of where the mouse is.")
            Case 1
                uiTips.SetToolTip(cmbSmartDisplayMode, $"Select when the graphic will display. For the ""{cmbSmartDisplayMode.Items(1).ToString}"" setting, this image will only display when the mouse is on the same monitor as MouseEyes.")
        End Select
    End Sub

    Private Sub chkPointerMode_CheckedChanged(sender As Object, e As EventArgs) Handles chkPointerMode.CheckedChanged
        ' Setting the checkbox from code while showing a selection must not be recorded as a user
        ' edit.
        If Not isProgrammaticPointerModeChange AndAlso selectedControls.Count = 1 AndAlso TypeOf selectedControls(0) Is SmartGraphicDrawable Then
            Dim graphic = DirectCast(selectedControls(0), SmartGraphicDrawable)
            graphic.IsPointer = chkPointerMode.Checked
            SyncControlDefinitionFromDrawable(graphic)
            MarkUnsavedChanges()
            Invalidate()
            CaptureUndoState()
            UpdateButtonStates()
        End If
    End Sub

#End Region

#Region "Extra Bits"

    Private Sub ComputeMinimumSize()

        Dim requiredCanvasHorizontal As Integer =
            canvasBounds.Width +
            pnlRightControls.Width +
            50 +
            8 'margins


        Dim requiredBoundsVertical As Integer =
            MenuStrip1.Height +
            pnlRightControls.Height +
            StatusControl.Height +
            StatusProfile.Height +
            24

        'Adjustment for window decorators, etc.
        Dim borderSizeX As Integer = Width - ClientSize.Width
        Dim borderSizeY As Integer = Height - ClientSize.Height

        Me.MinimumSize = New Size(requiredCanvasHorizontal + borderSizeX,
                                  requiredBoundsVertical + borderSizeY
                                  )

    End Sub

    ''' <summary>
    ''' A method that names DeviceDpi or DpiChanged fails to compile under Mono, so only these two
    ''' name them; they run on Windows alone and are never inlined into their callers.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function WindowsDeviceDpi() As Integer
        Return DeviceDpi
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub HandleDpiChangedOnWindows()
        AddHandler DpiChanged, AddressOf ProfileEditorForm_DpiChanged
    End Sub

    Private Sub ProfileEditorForm_DpiChanged(sender As Object, e As DpiChangedEventArgs)
        ' Recalculate canvas size for profile editor
        RecomputeCanvasBounds()

        ' Force layout so positions update
        Me.PerformLayout()
        pnlRightControls.PerformLayout()

        ' Redraw canvas border
        Me.Invalidate()
    End Sub

    Private Sub chkEyeBorder_Click(sender As Object, e As EventArgs) Handles chkEyeBorder.Click
        If Not chkEyeBorder.Enabled Then Exit Sub

        ' The border setting applies to every selected eye, and any non-eye controls in the
        ' selection are ignored.
        For Each eyeD As EyeDrawable In selectedControls.OfType(Of EyeDrawable)()
            eyeD.DrawBorder = chkEyeBorder.Checked
            SyncControlDefinitionFromDrawable(eyeD)
        Next

        MarkUnsavedChanges()
        CaptureUndoState("Eye Border")
        Me.Invalidate()

    End Sub

#End Region

End Class
