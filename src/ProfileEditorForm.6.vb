' Keeps two views of one profile in step: the drawables painted on the canvas and the
' ControlDefinition list in CurrentProfile. Profiles enter through ApplyProfileEditor, which asks
' ProfileLayoutEngine for drawables and shifts them from canvas-relative positions into form
' client coordinates. CreateDrawableFromDefinition and GetControlDefinition convert single
' controls in both directions using the same canvasBounds offset. Deleting edits the definitions
' first, then disposes drawables, renumbers IDs by ZOrder and rebuilds from the profile. Keyboard
' resize and delete finish by marking unsaved changes, capturing an undo snapshot and invalidating
' the form. canvasBounds must be current before any of these conversions run.
Imports System.IO
Imports System.Text.Json

Partial Public Class ProfileEditorForm

    Inherits ProfileCanvasFormAbstract

    ' Selection tracking

    Private Sub ResizeSelectedControlsFromCenter(scaleFactor As Double)
        ' Each selected drawable is resized, then its definition is synced so CurrentProfile
        ' matches the drawable. CInt rounds the scale to the nearest integer, with ties going to
        ' even, so 1.5 becomes 2 and 2.5 becomes 2. One undo snapshot covers the whole batch.
        If selectedControls.Count = 0 Then Return

        For Each control In selectedControls
            GroupResizeManager.ResizeDrawableFromCenter(control, CInt(scaleFactor), 1)
            SyncControlDefinitionFromDrawable(control)
        Next

        CaptureUndoState("Resize via keyboard")
        UpdateStatusBar()
        MarkUnsavedChanges()
        Invalidate()
    End Sub

#Region "Profile Saving"

    ''' <summary>
    ''' A profile counts as untitled when it is missing, has a blank name, has a name starting with
    ''' "Untitled" in any case (for example "untitled 2"), or has a blank Id. A named profile
    ''' without an Id still counts as untitled.
    ''' </summary>
    Private Function IsUntitledProfile(p As EyeProfileStructure) As Boolean
        If p Is Nothing Then Return True
        If String.IsNullOrWhiteSpace(p.Name) Then Return True
        If p.Name.Equals("Untitled Profile", StringComparison.OrdinalIgnoreCase) Then Return True
        If p.Name.StartsWith("Untitled", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.IsNullOrWhiteSpace(p.Id) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Replaces each character the platform forbids in file names with an underscore, then trims
    ''' the ends. For example, "Left/Right " becomes "Left_Right". Blank input returns an empty
    ''' string.
    ''' </summary>
    Private Function SanitizeProfileFileName(rawName As String) As String
        If String.IsNullOrWhiteSpace(rawName) Then Return String.Empty


        Dim invalid = System.IO.Path.GetInvalidFileNameChars()
        Dim cleaned = New String(rawName.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
        Return cleaned.Trim()
    End Function


#End Region


    ''' <summary>
    ''' Renumbers ZOrder to 0..n-1 while keeping the relative order. Because OrderBy is stable, ties
    ''' keep their list order, so ZOrders 0, 5, 5, 9 become 0, 1, 2, 3.
    ''' </summary>
    Private Sub NormalizeZOrder()

        ' Sort by existing ZOrder but reassign cleanly
        Dim ordered = DrawableControls.OrderBy(Function(c) c.ZOrder).ToList()

        For i As Integer = 0 To ordered.Count - 1
            ordered(i).ZOrder = i
        Next
    End Sub

    ''' <summary>Called whenever the editor marks the profile as modified.</summary>
    Public Overrides Sub MarkUnsavedChanges()
        ' The flag is set before the bars refresh, so both bars show the unsaved marker.
        hasUnsavedChanges = True
        UpdateStatusBar()
        UpdateProfileInfoBar()
    End Sub

    Private Function IsPointOnRectBorder(rect As Rectangle,
                                         p As Point,
                                         thickness As Integer) As Boolean
        ' A zero or negative thickness never counts as a hit.
        If thickness <= 0 Then Return False

        Dim outer = rect
        ' Shrinks the rectangle by thickness on every side. For a 10×10 rect at (0,0) with
        ' thickness 2, the inner rect is (2,2,6,6), so (1,5) is on the border and (5,5) is not.
        ' Rectangle.Contains excludes the right and bottom edges, so x=10 misses both rects.
        Dim inner = Rectangle.Inflate(outer, -thickness, -thickness)

        'tiny rects: if inner <=0, whole rect is border
        If inner.Width < 0 OrElse inner.Height < 0 Then
            ' When thickness is more than half the size, for example width 3 with thickness 2, the
            ' inner width goes negative and any point inside the rect counts.
            Return outer.Contains(p)
        End If

        Return outer.Contains(p) AndAlso Not inner.Contains(p)
    End Function

    ''' <summary>Hit test for selected controls border (topmost first).</summary>
    Private Function HitSelectedBorder(p As Point) As DrawableControlAbstract
        If selectedControls Is Nothing OrElse selectedControls.Count = 0 Then Return Nothing

        ' Searches the highest ZOrder first, so where selected controls overlap, the one drawn on
        ' top wins.
        Return selectedControls _
        .OrderByDescending(Function(c) c.ZOrder) _
        .FirstOrDefault(Function(c) IsPointOnRectBorder(c.Bounds, p, SELECTION_BORDER_THICKNESS))
    End Function

    Private Sub chkShowBorders_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowBorders.CheckedChanged
        ShowBorder = chkShowBorders.Checked
        Invalidate()
        ' Besides toggling borders, this handler also rewrites the window title from the unsaved
        ' flag.
        Me.Text = If(hasUnsavedChanges, "unsaved *", "saved")
    End Sub

    Private Sub chkShowDots_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowDots.CheckedChanged
        ShowDots = chkShowDots.Checked
        Invalidate()
    End Sub

    Private Sub ShowOMonitorImageChanged(sender As Object, e As EventArgs) Handles chkShowOMonitorImage.CheckedChanged
        ShowOMonitorImage = chkShowOMonitorImage.Checked
        Invalidate()
    End Sub


    Private Sub UpdateProfileInfoBar()
        ' Returns quietly if the label is not created yet.
        If lblProfileInfo Is Nothing Then Return

        ' ----------------------------
        ' Case 1: No profile loaded
        ' ----------------------------
        If CurrentProfile Is Nothing Then
            If hasUnsavedChanges Then
                lblProfileInfo.Text = "Profile: (unsaved changes)"
            Else
                lblProfileInfo.Text = "Profile: (none)"
            End If
            Return
        End If

        ' ----------------------------
        ' Case 2: Profile is loaded
        ' ----------------------------
        Dim ProfileName As String = If(String.IsNullOrWhiteSpace(CurrentProfile.Name), CurrentProfile.Id, CurrentProfile.Name)
        ' Gives a result such as "Profile: *Default    Type: Custom    Canvas: 240×240". The name
        ' falls back to the Id when blank, and the asterisk marks unsaved changes.
        Dim sizeText As String = $"{canvasBounds.Width}×{canvasBounds.Height}"
        Dim typeText As String = CurrentProfile.Type.ToString()

        ' Prefix asterisk if unsaved changes exist
        Dim prefix As String = If(hasUnsavedChanges, "*", "")

        lblProfileInfo.Text = $"Profile: {prefix}{ProfileName}    Type: {typeText}    Canvas: {sizeText}"

    End Sub


    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        'Check if more than 1 control is selected. If so, ask to make sure the user wants to delete them all. Provide shift key override of the confirmation dialog
        If selectedControls IsNot Nothing AndAlso selectedControls.Count > 1 AndAlso Not Utilities.IsShiftKeyPressed() Then
            ' The prompt appears only when two or more controls are selected and Shift is not
            ' held. A single selection is deleted without asking.
            If MessageBox.Show($"Delete {selectedControls.Count} selected controls?",
                               "Confirm Delete",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Warning) <> DialogResult.Yes Then
                Return
            End If
        End If
        DeleteSelectedControls()

    End Sub

    Private Sub DeleteSelectedControls()
        ' With nothing selected, only an information box is shown and nothing changes.
        If selectedControls Is Nothing OrElse selectedControls.Count = 0 Then
            MessageBox.Show("Please select one Or more controls to delete.", "Delete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Cancel anchor mode if it was active
        If isSettingAnchor Then CancelAnchor(True)

        ' 1) Update CurrentProfile.Controls first (canonical source)
        If CurrentProfile IsNot Nothing AndAlso CurrentProfile.Controls IsNot Nothing Then
            ' Definitions are removed by matching ID before ReassignControlIDs renumbers the IDs;
            ' after renumbering, the IDs would no longer match. A drawable with no matching
            ' definition is skipped here.
            For Each ctrl In selectedControls.ToList()
                ' Find matching control definition by ID
                Dim def = CurrentProfile.Controls.FirstOrDefault(Function(d) d.ID = ctrl.ID)
                If def IsNot Nothing Then
                    CurrentProfile.Controls.Remove(def)
                End If
            Next
        End If

        ' 2) Dispose controls (protect against exceptions)
        For Each ctrl In selectedControls.ToList()
            ' If DisposeDrawable throws, the Remove for that drawable is skipped and the loop
            ' moves on to the next one.
            Try
                DisposeDrawable(ctrl)
                m_drawableControls.Remove(ctrl)
            Catch
                ' ignore/dispose safe-fail
            End Try
        Next

        ' 3) Clean up z-order and renumber control IDs
        NormalizeZOrder()
        ' IDs become C1..Cn in ZOrder order, so after deleting C2 of C1..C3, the old C3 becomes
        ' C2.
        ReassignControlIDs()

        ' 4) Rebuild UI from the profile (ensures UI matches the profile)
        RebuildUsingEnginePreserveSelection()

        ' 5) Mark unsaved & clear internal selection
        MarkUnsavedChanges()
        ' The rebuild has just restored the selection by ID; it is cleared here, so after a delete
        ' nothing stays selected.
        selectedControls.Clear()
        UpdateButtonStates()
        ' The snapshot is taken after the removal, so it records the state without the deleted
        ' controls.
        CaptureUndoState("Delete")
        Invalidate()

    End Sub

    ''' <summary>
    ''' Sorts drawables and definitions separately by ZOrder and pairs them by position in those
    ''' sorted lists. For example, drawables with ZOrder 4, 1 and 7 become C1/0 (was 1), C2/1 (was
    ''' 4) and C3/2 (was 7). The definition at the same index gets the same ID and ZOrder.
    ''' </summary>
    Private Sub ReassignControlIDs()
        Dim newIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' OK We need to keep the names in the same relative order to fix for canvas layout. But now we know the Z order.
        Dim ordered = DrawableControls.OrderBy(Function(ctrl) ctrl.ZOrder).ToList()

        ' Also order profile controls if present
        Dim protoControls As List(Of ControlDefinition) = If(CurrentProfile?.Controls, New List(Of ControlDefinition)())
        Dim orderedProto = protoControls.OrderBy(Function(p) p.ZOrder).ToList()

        For i As Integer = 0 To ordered.Count - 1
            Dim newID = $"C{i + 1}"
            ordered(i).ID = newID
            ordered(i).ZOrder = i
            newIDs.Add(newID)

            ' If you still keep CurrentProfile.Controls in sync, update that instance too:
            Dim p = orderedProto.ElementAtOrDefault(i)
            If p IsNot Nothing Then
                p.ID = newID
                p.ZOrder = i
            End If
        Next

        ' Actually remove any leftover  definitions not in drawables
        If CurrentProfile?.Controls IsNot Nothing Then
            ' Trims definitions from the end of the list, in list order rather than ZOrder order,
            ' until there are no more definitions than drawables.
            While CurrentProfile.Controls.Count > ordered.Count
                CurrentProfile.Controls.RemoveAt(CurrentProfile.Controls.Count - 1)
            End While
        End If

    End Sub


#Region "Helper Functions"

    ''' <summary>Rounds a Double to Integer for DPI-scaling and size math.</summary>
    Private Shared Function RoundI(value As Double) As Integer
        ' CInt rounds to the nearest integer with ties to even, so 2.5 gives 2 and 3.5 gives 4.
        Return CInt(value)
    End Function

    'Returns the basic profile Name
    Private Function GetProfileNameSafe() As String

        'Give the profile name, or else the ProfileID
        Dim CurrentProfileName As String = Nothing
        If Not CurrentProfile Is Nothing Then
            ' Uses the Id when the name is blank. "(none)" is returned when there is no profile or
            ' both the name and the Id are blank.
            CurrentProfileName = If(String.IsNullOrWhiteSpace(CurrentProfile.Name), CurrentProfile.Id, CurrentProfile.Name)
        End If

        If Not String.IsNullOrWhiteSpace(CurrentProfileName) Then
            Return CurrentProfileName
        Else
            Return "(none)"
        End If


    End Function

    Private Sub RecomputeCanvasBounds()
        ' "/" is floating-point division in Visual Basic, e.g. DeviceDpi 144 over 96 gives 1.5 and
        ' a 240×240 canvas. Under Mono the canvas keeps its design size.
        Dim s As Double = If(IsMono, DESIGN_DPI, WindowsDeviceDpi()) / DESIGN_DPI

        ' The canvas is square at 160 design pixels scaled by the DPI factor.
        Dim w As Integer = CInt(160 * s)
        Dim h As Integer = CInt(160 * s)

        ' Calculate canvas placement relative to the ProfileEditorForm's window origin (client area of form)
        Dim border As Integer = 1
        ' Starting one pixel in from the left and one below the menu strip leaves room for the
        ' guide lines, which are drawn one pixel outside the canvas.
        Dim x As Integer = 1
        Dim y As Integer = MenuStrip1.Bottom + border

        canvasBounds = New Rectangle(x, y, w, h)
    End Sub

    Private Sub DrawCanvasGuideLines(g As Graphics)
        If ShowCanvasLines AndAlso canvasBounds.Width > 0 AndAlso canvasBounds.Height > 0 Then
            ' Ensure crisp 1-pixel line
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            ' Antialiasing and pixel offset are turned off so each line lands on whole pixels.
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Default

            Using pen As New Pen(CanvasLineColor, 1.0F)
                Dim left As Integer = canvasBounds.Left
                Dim top As Integer = canvasBounds.Top
                Dim right As Integer = canvasBounds.Right
                Dim bottom As Integer = canvasBounds.Bottom

                ' Rectangle.Right and Bottom lie one past the last canvas pixel, and left-1 and
                ' top-1 lie one before the first. The four lines therefore frame the canvas
                ' without covering any of its pixels. With the canvas at x=1, the left line falls
                ' at x=0.
                g.DrawLine(pen, left - 1, top - 1, right, top - 1)
                g.DrawLine(pen, left - 1, top - 1, left - 1, bottom)
                g.DrawLine(pen, right, top - 1, right, bottom)
                g.DrawLine(pen, left - 1, bottom, right, bottom)
            End Using
        End If
    End Sub

#End Region

#Region "Layout Handling"


    Private Function BuildLayoutForEditor(profile As EyeProfileStructure) As ProfileLayoutResult
        ' The layout engine gets the canvas height. Rejected controls are listed together in one
        ' warning box, one line each, with the missing image path.
        If profile Is Nothing Then Return Nothing

        ' OK We need to Build the layout
        Dim result = ProfileLayoutEngine.BuildLayout(profile, canvasBounds.Height)

        If result.RejectedControls IsNot Nothing AndAlso result.RejectedControls.Count > 0 Then
            Dim header = "The following controls could not be loaded:" & vbCrLf
            Dim Separator = vbCrLf
            MessageBox.Show(
            header & String.Join(Separator, result.RejectedControls.Select(Function(rc) $"{rc.Item1.Type} '{rc.Item1.ID}' uses missing image: {rc.Item2}")),
            "Profile Load Warnings", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End If

        ' OK Adjust for canvasbounds?
        If result?.Drawables IsNot Nothing Then
            For Each d In result.Drawables
                ' The engine returns positions relative to the canvas; adding the canvas origin
                ' turns them into form client coordinates. For example, (20,30) on a canvas at
                ' (1,25) becomes (21,55).
                d.Position = New Point(
                d.Position.X + canvasBounds.Left,
                d.Position.Y + canvasBounds.Top
                )
                d.ParentForm = Me
            Next
        End If

        Return result
    End Function

    Private Sub ApplyProfileEditor(profile As EyeProfileStructure)
        If profile Is Nothing Then Return

        ' Empty profile: skip drawables
        If profile.IsCustom AndAlso (profile.Controls Is Nothing OrElse profile.Controls.Count = 0) Then
            DisposeAndClearDrawables()
            m_drawableControls.Clear()
            CurrentProfile = profile
            UpdateProfileInfoBar()
            UpdateButtonStates()
            Invalidate()
            Return
        End If

        Dim result = BuildLayoutForEditor(profile)
        ' If the layout fails, the existing drawables stay in place untouched.
        If result Is Nothing Then Return

        ' Safe to refresh
        DisposeAndClearDrawables()
        m_drawableControls.Clear()
        ' Drawables are added in ascending ZOrder, so the list runs from bottom to top.
        For Each c In result.Drawables.OrderBy(Function(x) x.ZOrder)
            m_drawableControls.Add(c)
        Next

        UpdateProfileInfoBar()
        UpdateButtonStates()
        Invalidate()
    End Sub

    Public Sub ApplyProfileFromDebugger(newProfile As EyeProfileStructure)
        If newProfile Is Nothing Then Return

        ' CurrentProfile is assigned first because ApplyProfileEditor only sets it on the
        ' empty-profile path.
        CurrentProfile = newProfile
        ApplyProfileEditor(newProfile)

        ' Selection may be stale after controls changed.
        selectedControls.Clear()

        ' Selection is cleared before the snapshot, so the undo entry holds the new profile with
        ' nothing selected.
        CaptureUndoState("Debugger Edit")

        ' Update UI
        UpdateProfileInfoBar()
        UpdateButtonStates()
        Invalidate()
    End Sub
    ''' <summary>
    ''' Saves selection IDs, rebuilds controls from the profile definition,
    ''' then restores selection where IDs still exist.
    ''' </summary>
    Private Sub RebuildUsingEnginePreserveSelection()
        ' 1) Remember selected control IDs
        Dim selectedIds As List(Of String) = SelectedDrawables?.Select(Function(s) s.ID).Where(Function(id) Not String.IsNullOrEmpty(id)).ToList()

        ' 2) Rebuild the form from the current profile (pure refresh)
        ApplyProfileEditor(CurrentProfile)

        ' 3. Re-apply selection by ID
        selectedControls.Clear()

        ' Selection is restored by ID because the rebuild creates new drawable instances. IDs that
        ' no longer exist are dropped.
        If selectedIds IsNot Nothing AndAlso selectedIds.Count > 0 Then
            For Each id In selectedIds
                Dim ctrl As DrawableControlAbstract = DrawableControls.FirstOrDefault(Function(c) c.ID = id)
                If ctrl IsNot Nothing Then
                    selectedControls.Add(ctrl)
                End If
            Next
        End If

        ' 4. Refresh UI bits
        UpdateButtonStates()
        Invalidate()
    End Sub

#End Region

#Region "Clipboard Handling"
    ''' <summary>
    ''' Serializes the selected controls to json
    ''' </summary>
    Private Function SerializeSelectedControlsToJson() As String
        ' Each definition is a copy taken from the profile, or built from the drawable when no
        ' definition matches. Enums are written as names rather than numbers.
        Dim defs As List(Of ControlDefinition) = selectedControls.Select(Function(ctrl) GetControlDefinition(ctrl)).ToList()
        Dim options As New JsonSerializerOptions With {.WriteIndented = False}

        options.Converters.Add(New Text.Json.Serialization.JsonStringEnumConverter())
        Return JsonSerializer.Serialize(defs, options)
    End Function

    Private Function DeserializeControlsFromJson(json As String) As List(Of ControlDefinition)

        ' Uses the same enum-name converter as serialization, and matches property names
        ' case-insensitively, so clipboard text from copy reads back. Malformed JSON makes
        ' JsonSerializer throw a JsonException.
        Dim options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        options.Converters.Add(New Text.Json.Serialization.JsonStringEnumConverter())
        Return JsonSerializer.Deserialize(Of List(Of ControlDefinition))(json, options)

    End Function

    Private Function GetControlDefinition(ctrl As DrawableControlAbstract) As ControlDefinition
        ' A JSON round trip gives an independent copy, so later edits to the clipboard data do not
        ' touch the profile's definition. The fallback reads the enum from the class name minus
        ' "Drawable", so EyeDrawable gives Eye. Enum.Parse throws if no member matches.
        Dim def As ControlDefinition = CurrentProfile.Controls.FirstOrDefault(Function(d) d.ID = ctrl.ID)
        If def IsNot Nothing Then
            Return JsonSerializer.Deserialize(Of ControlDefinition)(JsonSerializer.Serialize(def))
        Else ' If nothing, make a basic ControlDefinition from the drawable. Left and top will be corrected by LayoutEngine when loading
            Trace.WriteLine($"ME: GetControlDefinition: def was nothing. Had to start a new ControlDefinition as fallback for ctrl.ID: {ctrl.ID}")
            Dim newDef = New ControlDefinition With {
                .ID = ctrl.ID,
                .Type = [Enum].Parse(GetType(ControlType), ctrl.GetType().Name.Replace("Drawable", ""))
            }

            ' This subtracts the canvas origin, undoing the offset that
            ' CreateDrawableFromDefinition and BuildLayoutForEditor add.
            newDef.Position = New Point(ctrl.Position.X - canvasBounds.Left, ctrl.Position.Y - canvasBounds.Top)

            newDef.Size = ctrl.Size
            newDef.ZOrder = ctrl.ZOrder
            newDef.Anchor = ctrl.Anchor
            newDef.ImagePath = ctrl.ImagePath
            newDef.SourceImagePath = ctrl.SourceImagePath
            newDef.MaintainAspectRatio = ctrl.MaintainAspectRatio
            newDef.IsPointer = If(TypeOf ctrl Is SmartGraphicDrawable, DirectCast(ctrl, SmartGraphicDrawable).IsPointer, False)

            Return newDef
        End If

    End Function

    Private Function CreateDrawableFromDefinition(def As ControlDefinition) As DrawableControlAbstract

        Dim ctrl As DrawableControlAbstract = Nothing

        ' Only Eye and SmartGraphic are built. Any other type is logged and returns Nothing, which
        ' callers must check.
        Select Case def.Type
            Case ControlType.Eye
                ctrl = New EyeDrawable()
            Case ControlType.SmartGraphic
                ctrl = New SmartGraphicDrawable()
            Case Else
                ' Log or ignore unknown control types
                Trace.WriteLine($"ME: Failed in CreateDrawableFromDefinition. Unkown control type: {def.Type} ")
        End Select

        If ctrl IsNot Nothing Then
            ctrl.ID = def.ID
            ' The canvas origin is added, so a definition at (20,30) on a canvas at (1,25) sits at
            ' (21,55) on the form.
            ctrl.Position = New Point(def.Position.X + canvasBounds.Left, def.Position.Y + canvasBounds.Top)

            ctrl.Size = def.Size
            ctrl.ZOrder = def.ZOrder
            ctrl.ImagePath = def.ImagePath
            ctrl.SourceImagePath = def.SourceImagePath
            ctrl.Anchor = def.Anchor
            ctrl.MaintainAspectRatio = def.MaintainAspectRatio
            ctrl.ParentForm = Me

            If TypeOf ctrl Is SmartGraphicDrawable Then
                CType(ctrl, SmartGraphicDrawable).IsPointer = def.IsPointer
            End If
            ' The image is loaded last, after size, paths and the aspect flag are set.
            ctrl.LoadImage(def)
        End If

        Return ctrl
    End Function
    ''' <summary>
    ''' Gets the next availible controlID C1, C2, C3 by seeing what is open in the existing drawables and Profile.Controls
    ''' </summary>
    Private Function GetNextAvailableControlID() As String
        Dim i As Integer = 1
        ' IDs from both drawables and definitions are gathered, ignoring case, so neither source
        ' can hand out a duplicate. The lowest free number wins: with C1 and C3 taken, the result
        ' is C2.
        Dim existingIDs As New HashSet(Of String)(DrawableControls.Select(Function(c) c.ID) _
                              .Union((If(CurrentProfile?.Controls, New List(Of ControlDefinition)())) _
                              .Select(Function(d) d.ID)), StringComparer.OrdinalIgnoreCase)


        While existingIDs.Contains($"C{i}")
            i += 1
        End While
        Return $"C{i}"
    End Function

    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click

        If CurrentProfile Is Nothing OrElse String.IsNullOrEmpty(CurrentProfile.Name) Then
            MessageBox.Show("No profile is currently loaded.", "Delete Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The files are found by the raw profile name under Documents\MouseEyes: one JSON file,
        ' plus a folder of the same name holding images.
        Dim ProfileName As String = CurrentProfile.Name
        Dim userProfileDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MouseEyes")
        Dim jsonFilePath As String = Path.Combine(userProfileDir, ProfileName & ".json")
        Dim imageFolderPath As String = Path.Combine(userProfileDir, ProfileName)
        ' Holding Shift skips both the confirmation and the success message.
        Dim Confirmdelete As Boolean = Utilities.IsShiftKeyPressed()
        ' If shift is pressed, or the user confirmed
        If Confirmdelete OrElse MessageBox.Show($"Are you sure you want to delete the profile '{ProfileName}'?", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then


            Try
                ' Delete the JSON profile file
                If File.Exists(jsonFilePath) Then
                    File.Delete(jsonFilePath)
                End If

                ' Delete the associated image folder if it exists
                If Directory.Exists(imageFolderPath) Then
                    Dim di As New DirectoryInfo(imageFolderPath)
                    ' The folder's attributes are reset to Normal before the recursive delete.
                    di.Attributes = FileAttributes.Normal
                    Directory.Delete(imageFolderPath, True)
                End If

                ' Notify success unless running in shift mode
                If Not Confirmdelete Then
                    MessageBox.Show($"Profile '{ProfileName}' deleted successfully.", "Delete Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                ' Clear current state (so next New profile starts clean)
                hasUnsavedChanges = False

                ' The canvas and selection are emptied and CurrentProfile is set to Nothing, so
                ' nothing still refers to the deleted profile.
                For Each ctrl In DrawableControls
                    DisposeDrawable(ctrl)
                Next

                m_drawableControls.Clear()
                selectedControls.Clear()
                CurrentProfile = Nothing

                ' Clear related registry data
                ProfileRegistry.Profiles.Clear()
                ' The registry is cleared and reloaded from built-in and custom sources, so the
                ' deleted profile drops out of every list.
                ProfileRegistry.ProfileMetadataList.Clear()
                ProfileRegistry.LoadBuiltInProfiles()
                ProfileRegistry.LoadCustomProfileMetadata()

                ' Start a new profile (and update the title bar)
                mnuNew_Click(Me, EventArgs.Empty)
                Invalidate()

                UpdateProfileInfoBar()
                UpdateButtonStates()

                ' Every open MouseEyesForm rebuilds its context menu so its profile list matches
                ' the reloaded registry.
                For Each frm In MouseEyesManager.Instance.GetAllForms()
                    If TypeOf frm Is MouseEyesForm Then
                        DirectCast(frm, MouseEyesForm).RebuildContextMenu()
                    End If
                Next

            Catch ex As Exception
                ' Any failure shows its message here; steps already done, such as deleting the
                ' JSON file, stay done.
                MessageBox.Show($"Failed to delete profile: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As EventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub

    Private Sub mnuEdit_DropDownOpening(sender As Object, e As EventArgs) Handles mnuEdit.DropDownOpening
        mnuCut.Enabled = selectedControls.Count > 0
        mnuCopy.Enabled = selectedControls.Count > 0
        ' Paste is enabled for any Unicode text on the clipboard; the text is not checked as JSON
        ' here.
        mnuPaste.Enabled = Clipboard.ContainsText(TextDataFormat.UnicodeText)
        mnuSelectAll.Enabled = DrawableControls.Count > 0
        ' Undo needs at least two snapshots on UndoStack, while redo needs just one on RedoStack.
        mnuUndo.Enabled = UndoStack.Count > 1
        mnuRedo.Enabled = RedoStack.Count > 0
    End Sub

    Private Sub mnuCut_Click(sender As Object, e As EventArgs) Handles mnuCut.Click
        If selectedControls.Count = 0 Then Return
        ' The selection is serialized before DeleteSelectedControls removes the matching
        ' definitions from the profile.
        Clipboard.SetText(SerializeSelectedControlsToJson(), TextDataFormat.UnicodeText)
        DeleteSelectedControls()
        UpdateButtonStates()
        MarkUnsavedChanges()
    End Sub


    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        If selectedControls.Count = 0 Then Return
        Clipboard.SetText(SerializeSelectedControlsToJson(), TextDataFormat.UnicodeText)
        UpdateButtonStates()
        ' Copying resets lastPasteOffset to zero, so pastes from this copy start their offset
        ' count again.
        lastPasteOffset = 0
    End Sub

#End Region

End Class
