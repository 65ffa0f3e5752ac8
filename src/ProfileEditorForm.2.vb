' Implements the profile editor's window lifecycle, its toolbox and its file commands. OnLoad
' builds the status bar and wires the drag-drop and trackbar handlers. It then calls mnuNew_Click,
' so an empty profile and an undo baseline exist before the user does anything, and OnShown and
' OnResize re-run layout once _uiReady is set. New, Load, Save and Save As share
' hasUnsavedChanges, CurrentProfile, DrawableControls and the undo/redo stacks; New and Load
' always finish, and Save and Save As finish once past their checks, by clearing both stacks and
' capturing a fresh baseline. Every save first passes CanSaveProfileConsideringCanvasBounds, then
' SaveProfileToDisk rebuilds the control definitions from the drawables, copies images, writes
' JSON and refreshes ProfileRegistry.
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract

#Region "Form/UI"
    ''' <summary>
    ''' Returns True when the caller may go on closing and False only when the user picks Cancel.
    ''' With no pending changes it returns at once without showing a dialog.
    ''' </summary>
    Private Function ConfirmCloseWithUnsavedChanges() As Boolean
        If Not hasUnsavedChanges Then Return True

        Dim result As DialogResult = MessageBox.Show("You have unsaved changes. Do you want to save before closing?",
                                                     "Unsaved Changes",
                                                     MessageBoxButtons.YesNoCancel,
                                                     MessageBoxIcon.Warning)

        Select Case result
            Case DialogResult.Cancel
                Return False

            Case DialogResult.Yes
                ' Yes saves through the same handler as the menu and then falls through to return
                ' True, whatever the save did.
                mnuSave_Click(Me, EventArgs.Empty)

            Case Else
                ' Do nothing for No or any other result.
        End Select

        Return True
    End Function
    ''' <summary>
    ''' Reports Cancelled to MouseEyesManager when the user cancels the unsaved-changes prompt;
    ''' otherwise it tears down the inspector, closes this form and reports ShutdownExecuted.
    ''' </summary>
    Public Function RequestShutdown() As MouseEyesManager.ShutdownRequestResult
        ' If there are unsaved changes, prompt the user.
        If Not ConfirmCloseWithUnsavedChanges() Then
            Return MouseEyesManager.ShutdownRequestResult.Cancelled
        End If

        ' Proceed with cleanup:
        ' Clean up the floating profile inspector.
        If _ProfileInspectorFormm IsNot Nothing Then
            ' The inspector is closed, disposed and set to Nothing in that order, so a second
            ' shutdown request skips this block.
            _ProfileInspectorFormm.Close()
            _ProfileInspectorFormm.Dispose()
            _ProfileInspectorFormm = Nothing
        End If

        ' Directly close the editor form if the user decided to save (or there were no unsaved changes)
        hasUnsavedChanges = False
        ' hasUnsavedChanges is cleared just before this, so any later
        ' ConfirmCloseWithUnsavedChanges call returns True without prompting again.
        Me.Close()

        Return MouseEyesManager.ShutdownRequestResult.ShutdownExecuted
    End Function

    ''' <summary>
    ''' Adds tooltips for controls whose hints are set in code rather than in the designer; the text
    ''' repeats the modifier-key behaviour (Shift, Ctrl) that the buttons' handlers implement.
    ''' </summary>
    Private Sub AddAdditionalTooltips()
        uiTips.SetToolTip(trkWidthRatio, "Adjust the Eye control's width.")
        uiTips.SetToolTip(btnResetSquare, "Make the selected Eyes perfectly square.")
        uiTips.SetToolTip(chkShowBorders, "Show a border around each control on the canvas.")
        uiTips.SetToolTip(chkShowDots, "Show debugging dots on graphics for alignment and troubleshooting.")
        uiTips.SetToolTip(chkShowOMonitorImage, "Show the Other Monitors' image even when the mouse is not over this form (editor only).")
        uiTips.SetToolTip(btnSetAnchor, "Set the anchor (pivot) point for the selected pointer control. Click the button, then click on the canvas to choose the anchor location.")
        uiTips.SetToolTip(btnLoadImage, "Load an image for the selected control(s). The image will be resized if it is too large for the canvas.")
        uiTips.SetToolTip(btnDelete, "Delete the selected control(s) from the canvas and the profile.")
        uiTips.SetToolTip(btnSelectNext, "Select the next control in Z-Order. Hold Shift to add the next unselected control to the selection.")
        uiTips.SetToolTip(btnBringToFront, "Bring the selected control(s) to the front (top) of the Z-Order. Hold Ctrl to move the selected control(s) forward by one position instead.")
        uiTips.SetToolTip(btnSendToBack, "Send the selected control(s) to the back (bottom) of the Z-Order. Hold Ctrl to move the selected control(s) backward by one position instead.")
        uiTips.SetToolTip(cmbSmartDisplayMode, "Select when the graphic will display.")
    End Sub

    ' Wire up Editor‐specific event handlers here.
    Protected Overrides Sub OnLoad(e As EventArgs)
        ' The base load runs first so that the shared canvas state exists before the editor
        ' adjusts it.
        MyBase.OnLoad(e)

        ' Instantiate the group resize/move manager.
        groupResizeMgr = New GroupResizeManager(Me, canvasBounds)

        ' No offset required since MenuStrip1 is within the form client area now
        Dim menuBarCorrection As Integer = MenuStrip1.Height

        ' Set the profile canvas to the top-left
        canvasBounds = New Rectangle(0, 0, 160, 160)

        ' canvasBounds is first reset to a 160 x 160 square at the origin and then recomputed from
        ' the current form layout, so later code sees bounds that fit the window.
        RecomputeCanvasBounds()

        ' ------------------------------------------------------------------
        ' 4.  Status-Bar labels
        ' ------------------------------------------------------------------
        lblProfileInfo.Spring = True
        ' With Spring on, both labels share the leftover width of the status strip; AutoSize off
        ' on the profile label lets it be stretched and clipped instead of growing.
        lblProfileInfo.AutoSize = False
        lblProfileInfo.TextAlign = ContentAlignment.MiddleLeft

        lblSelectionInfo.Spring = True
        lblSelectionInfo.AutoSize = True
        lblSelectionInfo.TextAlign = ContentAlignment.MiddleLeft

        ' ------------------------------------------------------------------
        ' 5.  Toolbox heading label
        ' ------------------------------------------------------------------
        Dim toolboxHeading As New Label() With {
            .Text = "Toolbox",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .AutoSize = True,
            .BackColor = Me.BackColor,
            .ForeColor = Color.Black,
            .Location = New Point(toolboxPanel.Left + 4, -1)   ' slight indent feels tidy
        }
        ' The label is given a Y of -1 so it sits one pixel above the top edge of the form.
        toolboxHeading.BringToFront()

        ' ---- Begin DragEventHandler event handlers ----
        Me.AllowDrop = True
        ' Dropping onto the form requires both AllowDrop and the DragEnter handler, which sets the
        ' allowed effect; DragDrop then receives the data.
        AddHandler Me.DragEnter, AddressOf Me_DragEnter
        AddHandler Me.DragDrop, AddressOf Me_DragDrop
        ' ---- End DragEventHandler event handlers ----

        ' Add custom MouseUp handler for trkWidthRatio
        AddHandler trkWidthRatio.MouseUp, AddressOf trkWidthRatio_MouseUp
        ' The MouseUp, KeyUp and Leave handlers give the width-ratio trackbar separate points at
        ' which a drag, a key change or a focus loss is finished, apart from its ongoing value
        ' changes.
        AddHandler trkWidthRatio.KeyUp, AddressOf trkWidthRatio_KeyUp
        AddHandler trkWidthRatio.Leave, AddressOf trkWidthRatio_Leave

        ' Fills the status bar and button enabled states before any profile exists, so the form
        ' never shows them blank.
        UpdateProfileInfoBar()
        UpdateButtonStates()

        ' Ensure double-buffered to avoid flicker when redrawing 
        pnlRightControls.GetType().GetProperty("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance) _
        .SetValue(pnlRightControls, True, Nothing)
        ' DoubleBuffered is a protected Control property, so it is reached through reflection with
        ' NonPublic and Instance flags; this cuts flicker when these panels repaint.
        toolboxPanel.GetType().GetProperty("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance) _
        .SetValue(toolboxPanel, True, Nothing)

        ' ------------------------------------------------------------------
        ' 2.  Ensure the Profile and Selection info appears always, even before a profile is opened.
        ' ------------------------------------------------------------------
        Me.mnuNew_Click(Me, EventArgs.Empty)

        ' Setting the flag last keeps OnResize from running layout while OnLoad is still building
        ' the UI.
        _uiReady = True
    End Sub
    ''' <summary>
    ''' The canvas bounds are computed before the minimum size, so ComputeMinimumSize can use the
    ''' bounds that were just updated.
    ''' </summary>
    Private Sub LayoutEditor()
        RecomputeCanvasBounds()
        ComputeMinimumSize()
    End Sub
#End Region


#Region "Painting"

    ' Handle the Shown event to apply the layout once the form is visible.
    Protected Overrides Sub OnShown(e As EventArgs)
        ' Layout runs again once the form is visible, because sizes and DPI scaling are final only
        ' at this point.
        MyBase.OnShown(e)

        ' Back to initialization complete
        LayoutEditor()
        PerformLayout()
        pnlRightControls.PerformLayout()
        ' The flag is set again here, so resize-driven layout stays on even if OnLoad did not
        ' reach its end.
        _uiReady = True
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Resize events that fire while the form is being built are ignored until _uiReady is
        ' True.
        If _uiReady Then
            ' Ensure initial layout 
            Me.PerformLayout()
        End If
    End Sub

    ''' <summary>
    ''' A diagnostic dump of DPI, form, canvas and panel metrics in one message box. Scale Factor is
    ''' DeviceDpi / 96, so 144 DPI shows 1.50; Gap is the panel's Left minus the canvas's Right.
    ''' </summary>
    Private Sub DumpLayoutInfo()
        Dim gapBetweenCanvasAndRhsPanel As Integer = pnlRightControls.Left - canvasBounds.Right

        Dim lineBreak = vbCrLf
        MessageBox.Show($"{ NameOf(DeviceDpi)} = {DeviceDpi}" &
                   lineBreak &
                   $"Scale Factor = {DeviceDpi / 96:0.00}" & lineBreak & lineBreak &
                       $"Form Size = {Size.Width} x {Size.Height}" & lineBreak &
                       $"Client Size = {ClientSize.Width} x {ClientSize.Height}" & lineBreak &
                       $"Minimum Size = {MinimumSize.Width} x {MinimumSize.Height}" & lineBreak & lineBreak &
                       $"Canvas Left = {canvasBounds.Left}" & lineBreak &
                       $"Canvas Right = {canvasBounds.Right}" & lineBreak &
                       $"Canvas Width = {canvasBounds.Width}" & lineBreak &
                       $"Canvas Height = {canvasBounds.Height}" & lineBreak & lineBreak &
                       $"Panel Left = {pnlRightControls.Left}" & lineBreak &
                       $"Panel Right = {pnlRightControls.Right}" & lineBreak &
                       $"Panel Width = {pnlRightControls.Width}" & lineBreak &
                       $"Panel Height = {pnlRightControls.Height}" & lineBreak & lineBreak &
                       $"ClientWidth = {ClientSize.Width}" & lineBreak &
                       $"PanelLeft = {pnlRightControls.Left}" & lineBreak &
                       $"PanelRight = {pnlRightControls.Right}" & lineBreak &
                       $"DistanceFromRight = {ClientSize.Width - pnlRightControls.Right}" & lineBreak &
                       $"Gap = {gapBetweenCanvasAndRhsPanel}" & lineBreak &
                       $"Form.Font = {Font.Name} {Font.Size}" & lineBreak &
                       $"Button.Font = {btnDelete.Font.Name} {btnDelete.Font.Size}" & lineBreak &
                       $"Button.Height = {btnDelete.Height}" & lineBreak &
                       $"Button.PreferredHeight = {TextRenderer.MeasureText(btnDelete.Text, btnDelete.Font).Height}" & lineBreak &
                       $"CurrentAutoScaleDimensions = {CurrentAutoScaleDimensions.Width}, {CurrentAutoScaleDimensions.Height}" & lineBreak &
                       $"AutoScaleDimensions = {AutoScaleDimensions.Width}, {AutoScaleDimensions.Height}",
                       "Profile Editor Layout Information",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' A diagnostic that shows the heights of the right-hand controls beside the form font size,
    ''' for comparing how they scaled.
    ''' </summary>
    Private Sub DumpButtonSizesInfo()
        MessageBox.Show($"btnDelete.Height = {btnDelete.Height}" & vbCrLf &
                            $"btnBringToFront.Height = {btnBringToFront.Height}" & vbCrLf &
                            $"btnSendToBack.Height = {btnSendToBack.Height}" & vbCrLf &
                            $"chkPointerMode.Height = {chkPointerMode.Height}" & vbCrLf &
                            $"cmbSmartDisplayMode.Height = {cmbSmartDisplayMode.Height}" & vbCrLf &
                            $"Font = {Font.Size}")
    End Sub

#End Region

#Region "Toolbox"

    ''' <summary>
    ''' Creates one clickable label for each drawable type offered to the user: an Eye and a Smart
    ''' Graphic. Each label's Tag is the type name with "Drawable" removed, so EyeDrawable becomes
    ''' "Eye", the same stripping SaveProfileToDisk uses to parse ControlType.
    ''' </summary>
    Private Sub InitializeToolbox()

        ' Instances are built only to read their Description and DescriptionLong and their type
        ' name; they are never placed on the canvas.
        Dim drawablesForToolbox() As DrawableControlAbstract = {New EyeDrawable(), New SmartGraphicDrawable()}

        For Each drawableTool In drawablesForToolbox
            ' Under Mono, TextRenderer sizes a bordered, padded label too short to draw its text;
            ' GDI+ sizing there leaves room.
            Dim toolboxLabel As New Label() With {
                .Text = drawableTool.Description,
                .Tag = drawableTool.GetType().Name.Replace("Drawable", ""),
                .AutoSize = True,
                .BorderStyle = BorderStyle.FixedSingle,
                .Padding = New Padding(5),
                .Margin = New Padding(5),
                .Cursor = System.Windows.Forms.Cursors.Hand,
                .UseCompatibleTextRendering = IsMono
            }
            ' A tooltip is added only when the long description has visible text; empty or
            ' whitespace-only descriptions leave the label without one.
            Dim tooltipText As String = drawableTool.DescriptionLong
            If Not String.IsNullOrWhiteSpace(tooltipText) Then
                uiTips.SetToolTip(toolboxLabel, tooltipText)
            End If
            ' Only MouseDown is wired, so pressing the label is what starts its toolbox action.
            AddHandler toolboxLabel.MouseDown, AddressOf ToolboxItem_MouseDown
            toolboxPanel.Controls.Add(toolboxLabel)
        Next
    End Sub
#End Region

#Region "File Menu"
    ''' <summary>
    ''' Replaces the editor contents with an empty "Untitled Profile" that gets a new GUID Id.
    ''' Holding Shift skips the unsaved-changes prompt and discards changes; Cancel aborts before
    ''' anything is cleared.
    ''' </summary>
    Private Sub mnuNew_Click(sender As Object, e As EventArgs) Handles mnuNew.Click
        ' Shift is read from the keyboard at click time, so it also works when this handler is
        ' called from code, as OnLoad does.
        Dim shiftIsPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        If hasUnsavedChanges And Not shiftIsPressed Then
            Dim result = MessageBox.Show(
                                        "You have unsaved changes. Do you want to save before loading a new profile?",
                                        "Unsaved Changes",
                                        MessageBoxButtons.YesNoCancel,
                                        MessageBoxIcon.Warning
                                    )
            If result = DialogResult.Cancel Then
                Return
            ElseIf result = DialogResult.Yes Then
                mnuSave_Click(Me, EventArgs.Empty)
            End If
        End If

        ' Drawables are disposed and the selection is cleared before the new profile is applied,
        ' so no selected item points at a disposed drawable.
        DisposeAndClearDrawables()
        selectedControls.Clear()

        ' DesignHeight takes the current canvas height and ProfileWidthPercentage is 1, so the new
        ' profile's design size matches the canvas it is edited on.
        CurrentProfile = New EyeProfileStructure With {
            .Id = Guid.NewGuid().ToString(),
            .Name = "Untitled Profile",
            .Description = "",
            .Type = ProfileType.Custom,
            .IsCustom = True,
            .Controls = New List(Of ControlDefinition),
            .DesignHeight = canvasBounds.Height,
            .ProfileWidthPercentage = 1,
            .ScaleWithForm = True
        }
        ApplyProfileEditor(CurrentProfile)

        UpdateProfileInfoBar()

        Invalidate()
        ' The flag is cleared after ApplyProfileEditor and Invalidate, so nothing done while the
        ' blank profile is set up counts as an edit.
        hasUnsavedChanges = False
        UpdateButtonStates()

        ' --- Init undo/redo stack for this profile ---
        UndoStack.Clear()
        RedoStack.Clear()
        CaptureUndoState("") ' Store blank/new state as the initial baseline
    End Sub

    ''' <summary>
    ''' Asks to save pending changes as New does, then opens a JSON profile from the user's
    ''' MouseEyes documents folder and applies it to the editor.
    ''' </summary>
    Private Sub mnuLoad_Click(sender As Object, e As EventArgs) Handles mnuLoad.Click
        Dim shiftIsPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        If hasUnsavedChanges And Not shiftIsPressed Then
            Dim result = MessageBox.Show(
                                        "You have unsaved changes. Do you want to save before loading a new profile?",
                                        "Unsaved Changes",
                                        MessageBoxButtons.YesNoCancel,
                                        MessageBoxIcon.Warning
                                    )
            If result = DialogResult.Cancel Then
                Return
            ElseIf result = DialogResult.Yes Then
                mnuSave_Click(Me, EventArgs.Empty)
                ' The flag is cleared even if the save did not complete, so the user is not
                ' prompted again for the profile being replaced.
                hasUnsavedChanges = False
            End If
        End If

        Dim ofd As New OpenFileDialog()
        ofd.InitialDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MouseEyes")
        ofd.Filter = "JSON Files (*.json)|*.json"
        ofd.Title = "Select a MouseEyes Profile"

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                ' Reading, parsing and applying all run inside the Try, so a missing file, bad
                ' JSON or an unknown enum name ends in the error box and leaves the current
                ' profile in place.
                Dim json = File.ReadAllText(ofd.FileName)

                ' Case-insensitive property names and string enum names let hand-edited files
                ' load; the enum converter matches the one SaveProfileToDisk uses to write, so
                ' saved files read back the same way.
                Dim options As New JsonSerializerOptions With {
                    .PropertyNameCaseInsensitive = True
                }
                options.Converters.Add(New JsonStringEnumConverter())

                ' Deserialize returns Nothing for a JSON null literal, which is reported as a
                ' parse warning rather than an exception.
                Dim loadedProfile = JsonSerializer.Deserialize(Of EyeProfileStructure)(json, options)
                If loadedProfile IsNot Nothing Then
                    ' Set Name and Id from the filename.
                    Dim profileNameFromFile = Path.GetFileNameWithoutExtension(ofd.FileName)
                    ' The file name wins over any name stored inside the JSON: loading "Cats.json"
                    ' gives Name "Cats" and Id "Cats", and the profile is always marked custom.
                    loadedProfile.Name = profileNameFromFile
                    loadedProfile.Id = profileNameFromFile
                    loadedProfile.IsCustom = True

                    CurrentProfile = loadedProfile
                    ApplyProfileEditor(CurrentProfile)
                    hasUnsavedChanges = False
                    selectedControls.Clear()
                    UpdateButtonStates()
                Else
                    MessageBox.Show("The selected file could not be parsed as a valid profile.", "Load Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show($"Failed to load profile {ofd.FileName}" & vbCrLf & vbCrLf & "Error Message: " & vbCrLf & ex.Message, "Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        ' --- Init undo/redo stack for this profile ---
        UndoStack.Clear()
        RedoStack.Clear()
        CaptureUndoState("") ' Store blank/new state as the initial baseline
    End Sub

    ''' <summary>
    ''' Saves a profile to disk, syncing its ControlDefinitions from the editor's drawables.
    ''' </summary>
    Private Function SaveProfileToDisk(profile As EyeProfileStructure, profileFolder As String, Optional overwrite As Boolean = False) As Boolean
        ' Any failure in syncing, copying, serialising or writing shows an error, breaks into an
        ' attached debugger and returns False; True means the JSON was written and the registry
        ' was updated.
        Try
            If Not Directory.Exists(profileFolder) Then
                Directory.CreateDirectory(profileFolder)
            End If

            ' ------------------------------------------------------------------
            ' 1) Sync the in-memory drawables into the profile's ControlDefinitions
            ' ------------------------------------------------------------------
            profile.Controls.Clear()
            ' IDs are compared ignoring case, so "c1" and "C1" count as the same ID.
            Dim usedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim autoIdCounter As Integer = 1

            profile.DesignHeight = canvasBounds.Height ' Anti-Letterbox-Spike™

            For Each drawable In DrawableControls
                ' 1) Pick a safe ID (only change if missing/empty or conflicting)
                Dim id = drawable.ID
                ' Blank or duplicate IDs get the next free "C" number. For example, drawables with
                ' IDs "C1", "" and "C1": the first keeps C1, the second skips the taken C1 and
                ' gets C2, and the third is a duplicate and gets C3.
                If String.IsNullOrWhiteSpace(id) OrElse usedIds.Contains(id) Then
                    Do While usedIds.Contains($"C{autoIdCounter}")
                        autoIdCounter += 1
                    Loop
                    id = $"C{autoIdCounter}"
                End If
                usedIds.Add(id)

                ' 2) Build a ControlDefinition - position is translated from canvas to the client origin of the profile (0, 0)
                Dim ctrlDef As New ControlDefinition With {
                    .ID = id,
                    .Type = CType([Enum].Parse(GetType(ControlType), drawable.GetType().Name.Replace("Drawable", "")), ControlType),
                    .ZOrder = drawable.ZOrder,
                    .Size = drawable.Size,
                    .Position = New Point(drawable.Position.X - canvasBounds.Left, drawable.Position.Y - canvasBounds.Top),
                    .ImagePath = drawable.ImagePath,
                    .SourceImagePath = drawable.SourceImagePath,
                    .MaintainAspectRatio = drawable.MaintainAspectRatio,
                    .Anchor = drawable.Anchor,
                    .ScaleWithForm = True
                }

                ' --- Ensure the source image is copied into the profile folder ---
                If Not String.IsNullOrEmpty(drawable.SourceImagePath) AndAlso File.Exists(drawable.SourceImagePath) Then
                    Dim imageFileName = Path.GetFileName(drawable.SourceImagePath)
                    Dim destImagePath = Path.Combine(profileFolder, imageFileName)
                    ' Copy if not present or if the file differs.
                    If Not File.Exists(destImagePath) OrElse Not FileEquals(drawable.SourceImagePath, destImagePath) Then
                        File.Copy(drawable.SourceImagePath, destImagePath, True)
                    End If
                    ' Only update export/resolved properties if the copy succeeded
                    ctrlDef.ImagePath = imageFileName
                    ctrlDef.SourceImagePath = destImagePath
                    ' Update the drawable so it loads from the relative name in the final profile folder
                    drawable.ImagePath = imageFileName
                    drawable.SourceImagePath = destImagePath
                End If

                ' ------------------------------------------------------------------
                ' Export type-specific properties for JSON serialization.
                ' ------------------------------------------------------------------
                If TypeOf drawable Is CpuNetworkGaugeDrawable Then
                    Dim sysDrawable = TryCast(drawable, CpuNetworkGaugeDrawable)
                    If sysDrawable IsNot Nothing Then
                        ctrlDef.RefreshMs = sysDrawable.RefreshMs
                    End If
                ElseIf TypeOf drawable Is SmartGraphicDrawable Then
                    Dim smDrawable = TryCast(drawable, SmartGraphicDrawable)
                    If smDrawable IsNot Nothing Then
                        ctrlDef.SmartDisplayMode = smDrawable.DisplayMode
                        ctrlDef.IsPointer = smDrawable.IsPointer
                    End If
                ElseIf TypeOf drawable Is EyeDrawable Then
                    Dim eyeCtrl As EyeDrawable = DirectCast(drawable, EyeDrawable)
                    ctrlDef.PupilSize = eyeCtrl.PupilSizeFactor
                    ctrlDef.EyeImageScale = eyeCtrl.EyeImageScale
                    ctrlDef.DrawBorder = eyeCtrl.DrawBorder
                End If

                profile.Controls.Add(ctrlDef)
            Next

            ' For JSON export: clear source image metadata.
            For Each ctrl In profile.Controls
                ctrl.SourceImagePath = Nothing
            Next

            ' ------------------------------------------------------------------
            ' 2) Serialize and write to disk
            ' ------------------------------------------------------------------
            Dim options As New JsonSerializerOptions With {.WriteIndented = True}
            options.Converters.Add(New JsonStringEnumConverter())
            Dim profileJson As String = JsonSerializer.Serialize(profile, options)

            ' The JSON goes to MyDocuments\MouseEyes\<Name>.json, which is the folder
            ' mnuLoad_Click browses; the images went to profileFolder.
            Dim profileFilePath As String = Path.Combine(
                            Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                            "MouseEyes", profile.Name & ".json")
            ' The overwrite prompt is shown only when the caller passes overwrite False; answering
            ' No returns False before anything is written.
            If File.Exists(profileFilePath) AndAlso Not overwrite Then
                Dim confirm = MessageBox.Show(
                                $"The profile '{profile.Name}' already exists. Overwrite?",
                                "Confirm Overwrite",
                                MessageBoxButtons.YesNo,
                                MessageBoxIcon.Warning)
                If confirm = DialogResult.No Then
                    Return False
                End If
            End If

            File.WriteAllText(profileFilePath, profileJson)

            ' Refresh the in-memory profile list.
            ProfileRegistry.LoadCustomProfileMetadata()
            ProfileRegistry.Profiles.RemoveAll(Function(p) p.Name = profile.Name)
            ProfileRegistry.Profiles.Add(profile)

            hasUnsavedChanges = False
            UpdateProfileInfoBar()
            UpdateStatusBar()
            Return True

        Catch ex As Exception
            MessageBox.Show("Failed to save profile: " & ex.Message, "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Debugger.Break()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns baseName itself if that file is free, otherwise adds _1, _2 and so on: with
    ''' "eye.png" and "eye_1.png" both present it returns "eye_2.png".
    ''' </summary>
    Private Function GetUniqueFileName(folder As String, baseName As String) As String
        Dim nameNoExt = IO.Path.GetFileNameWithoutExtension(baseName)
        Dim ext = IO.Path.GetExtension(baseName)
        Dim i = 1
        Dim candidate = baseName
        Do While File.Exists(Path.Combine(folder, candidate))
            candidate = $"{nameNoExt}_{i}{ext}"
            i += 1
        Loop
        Return candidate
    End Function

    ''' <summary>
    ''' Compares both files byte for byte after reading each one fully into memory. Any read error
    ''' counts as "not equal".
    ''' </summary>
    Private Function FileEquals(path1 As String, path2 As String) As Boolean
        Try
            Dim file1Bytes = File.ReadAllBytes(path1)
            Dim file2Bytes = File.ReadAllBytes(path2)
            Return Enumerable.SequenceEqual(file1Bytes, file2Bytes)
        Catch
            Return False
        End Try
    End Function

    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        ' Empty canvases and canvases with controls entirely outside the canvas are rejected here,
        ' before any save or Save As prompt appears.
        If Not CanSaveProfileConsideringCanvasBounds() Then Exit Sub


        ' If the profile is untitled (new unsaved), treat as Save As
        If IsUntitledProfile(CurrentProfile) Then
            ' Prompt for Save As just like mnuSaveAs_Click
            mnuSaveAs_Click(sender, e)
            ' Untitled profiles take the Save As path, so a user-chosen name is always requested
            ' before the first write to disk.
            Return
        End If

        ' Prevents "Null Reference" when mnuSave_Click is used before the CurrentProfile is defined.
        If (CurrentProfile Is Nothing OrElse String.IsNullOrEmpty(CurrentProfile.Name)) Then
            mnuSaveAs_Click(sender, e)
            Return
        End If

        ' For normal saves, just save and overwrite on disk
        Dim profileFolder = Path.Combine(ProfileRegistry.GetUserProfilesRoot(), CurrentProfile.Name)
        ' A plain save always overwrites without asking. The folder is the user profiles root plus
        ' the profile name, and SaveProfileToDisk copies images into it.
        SaveProfileToDisk(CurrentProfile, profileFolder, overwrite:=True)
        ProfileRegistry.LoadCustomProfileMetadata()
        UpdateProfileInfoBar()
        UpdateStatusBar()
        ' --- Undo history: priority is to clear and set new baseline ---
        UndoStack.Clear()
        RedoStack.Clear()
        CaptureUndoState("Save")
        ' Call the Rebuild of the context menu
        For Each frm In MouseEyesManager.Instance.GetAllForms()
            If TypeOf frm Is MouseEyesForm Then
                DirectCast(frm, MouseEyesForm).RebuildContextMenu()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Asks for a name, cleans it with SanitizeProfileFileName, rejects blank or built-in names,
    ''' and saves the current canvas under that name. Holding Shift skips the overwrite question.
    ''' </summary>
    Private Sub mnuSaveAs_Click(sender As Object, e As EventArgs) Handles mnuSaveAs.Click
        ' --- Always prompt for a new name, then save to user folder ---
        Dim shiftIsPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        If Not CanSaveProfileConsideringCanvasBounds() Then Exit Sub

        ' Prompt for a new profile name
        Dim newName As String = InputBox("Enter a name for the new profile:", "Save Profile As", "")
        ' An empty or whitespace entry, such as what InputBox gives when the user cancels, quietly
        ' ends the command.
        If String.IsNullOrWhiteSpace(newName) Then Return

        Dim safeName = SanitizeProfileFileName(newName.Trim())
        If String.IsNullOrWhiteSpace(safeName) Then
            MessageBox.Show("Please enter a valid profile name.", "Invalid Name", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Prevent overwriting a protected, built-in profile name
        Dim reservedNames = ProfileRegistry.Profiles.Where(Function(p) Not p.IsCustom).Select(Function(p) p.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
        If reservedNames.Contains(safeName) Then
            MessageBox.Show($"'{safeName}' is a reserved name for a built-in profile. Please choose a different name.", "Reserved Name", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The new profile starts with an empty Controls list; SaveProfileToDisk fills it from the
        ' drawables on the canvas, so it ends up carrying the current design under the new name.
        Dim newProfile As New EyeProfileStructure With {
            .Name = safeName,
            .Id = safeName,
            .Description = "",
            .Type = ProfileType.Custom,
            .IsCustom = True,
            .ProfileWidthPercentage = 1,
            .ScaleWithForm = True,
            .DesignHeight = canvasBounds.Height,
            .Controls = New List(Of ControlDefinition)
        }

        ' --- Overwrite check ---
        Dim root As String = ProfileRegistry.GetUserProfilesRoot()
        ' This check looks for <root>\<name>.json under the user profiles root and is skipped when
        ' Shift was held at the start of the command.
        If File.Exists(Path.Combine(root, safeName & ".json")) And Not shiftIsPressed Then
            Dim answer = MessageBox.Show($"A profile named '{safeName}' already exists. Do you want to overwrite it?",
                                     "Confirm Overwrite",
                                     MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If answer <> DialogResult.Yes Then Exit Sub
        End If

        ' --- SAVE (overwrite allowed) ---
        Dim profileFolder = Path.Combine(root, safeName)
        ' CurrentProfile is switched to the new profile only when the write succeeds; on failure
        ' the editor keeps the profile it had.
        If SaveProfileToDisk(newProfile, profileFolder, overwrite:=True) Then
            CurrentProfile = newProfile
            UpdateStatusBar()
            Me.Refresh()
        End If
        ProfileRegistry.LoadCustomProfileMetadata()
        UpdateProfileInfoBar()
        UpdateStatusBar()
        ' --- Undo history: priority is to clear and set new baseline ---
        UndoStack.Clear()
        RedoStack.Clear()
        CaptureUndoState("Save As")
        ' MouseEyesManager is asked to refresh its installed profiles, so the new name can be
        ' found outside the editor.
        MouseEyesManager.Instance.RefreshInstalledProfiles()
    End Sub
#End Region

    ' Returns a snapshot of all controls attached to the profile that lie entirely outside the canvas.
    Private Function GetTotallyOffCanvasDrawables() As List(Of DrawableControlAbstract)
        ' An empty list is returned for a null or empty DrawableControls, so callers can always
        ' test Count.
        Dim offCanvasDrawables As New List(Of DrawableControlAbstract)()
        If DrawableControls Is Nothing OrElse DrawableControls.Count = 0 Then
            Return offCanvasDrawables
        End If

        For Each d In DrawableControls
            Dim rect = New Rectangle(d.Position, d.Size)
            ' Partial overlap counts as on the canvas; only rectangles with no shared area are
            ' listed. Edges that only touch do not intersect: with the canvas at (0, 0, 160, 160),
            ' a 20 x 20 drawable at X 160 is reported as off the canvas.
            If Not rect.IntersectsWith(canvasBounds) Then
                offCanvasDrawables.Add(d)
            End If
        Next

        Return offCanvasDrawables
    End Function

    ''' <summary>
    ''' Does nothing for a null or empty list. Otherwise each drawable appears as "ID
    ''' (Description)", with "(no id)" standing in for a blank ID, and the entries are joined with
    ''' commas into one message.
    ''' </summary>
    Private Sub ShowOffCanvasSaveBlockedMessage(off As List(Of DrawableControlAbstract))
        If off Is Nothing OrElse off.Count = 0 Then
            Exit Sub
        End If

        Dim breaker As String = ", "
        Dim lines = String.Join(breaker, off.Select(Function(d)
                                                        ' Pull lines from the list of any Drawables that are totally off the canvas
                                                        Dim idLabel = If(String.IsNullOrWhiteSpace(d.ID), "(no id)", d.ID)
                                                        Return $"{idLabel} ({d.Description})"
                                                    End Function))

        MessageBox.Show("One or more controls are totally off the canvas. Move them onto the canvas before saving:" & vbCrLf & vbCrLf & lines,
                    "Save Blocked",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
    End Sub

    ' Checks that the drawables exist and none is totally off canvasBounds; shows message boxes when saving is blocked.
    Private Function CanSaveProfileConsideringCanvasBounds() As Boolean
        ' A profile with no drawables is refused with an informational message, so no profile
        ' without controls is ever written.
        If DrawableControls Is Nothing OrElse DrawableControls.Count = 0 Then
            MessageBox.Show(
            "There are no controls loaded on the canvas. Add at least one control before saving this profile.",
            "Nothing to Save",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return False
        End If

        Dim offCanvasDrawables As List(Of DrawableControlAbstract) = GetTotallyOffCanvasDrawables()
        ' Even a single drawable lying wholly outside canvasBounds blocks the save, because its
        ' saved position would fall outside the profile's design area.
        If offCanvasDrawables.Count > 0 Then
            ShowOffCanvasSaveBlockedMessage(offCanvasDrawables)
            Return False
        End If

        Return True
    End Function


End Class
