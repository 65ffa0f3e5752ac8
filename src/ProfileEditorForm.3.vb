' Handles the selection status text, closing the form, assigning or clearing images on selected
' drawables, drag-and-drop of toolbox items and image files onto the canvas, painting, and the
' left-button press that starts selection, rubberband or drag. The methods share selectedControls,
' the drawable list (m_drawableControls / DrawableControls), canvasBounds and
' CurrentProfile.Controls, whose ControlDefinition entries are matched to drawables by ID.
' Drawables hold form-client coordinates, while definitions created here store positions relative
' to the canvas origin (minus canvasBounds.Left/Top). An edit usually changes the drawable,
' mirrors it into its definition, then calls CaptureUndoState, MarkUnsavedChanges,
' UpdateButtonStates and Invalidate.
Imports System.IO


Partial Public Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract


#Region " Members "

    'variables for Ctrl-click-to-remove-from-selection deferral:


#End Region

    ''' <summary>
    ''' Rebuilds lblSelectionInfo from the current selection. Each selected drawable contributes ID,
    ''' description, size and a canvas-relative position. Only a single selection adds anchor,
    ''' Z-order and image clauses.
    ''' </summary>
    Friend Sub UpdateStatusBar()
        If selectedControls.Count = 0 Then
            lblSelectionInfo.Text = "Selected: (none)"
        Else
            Dim sb As String = String.Join(", ", selectedControls.Select(
            Function(c)
                ' Converts client coordinates to canvas coordinates, e.g. Position (120, 90) with
                ' canvasBounds at (20, 40) is shown as "Pos: 100,50".
                Dim adjX As Integer = c.Position.X - canvasBounds.Left
                Dim adjY As Integer = c.Position.Y - canvasBounds.Top
                Return $"{c.ID}: {c.Description}, Size: {c.Size.Width}×{c.Size.Height}, Pos: {adjX},{adjY}"
            End Function))

            If selectedControls.Count = 1 Then
                Dim zBase As DrawableControlAbstract = selectedControls(0)
                ' The displayed Z-order is the control's rank among all drawables sorted by
                ' ZOrder, not its raw ZOrder value, made one-based below. E.g. ZOrders 0, 5, 7
                ' with the 5 selected gives index 1, shown as "Z-Order 2 of 3". OrderBy is stable,
                ' so equal ZOrders keep list order.
                Dim sortedByZ = DrawableControls.OrderBy(Function(c) c.ZOrder).
                                ToList()
                Dim zOrder As Integer = sortedByZ.IndexOf(zBase)


                'build textual anchor
                Dim anchorText As String = ""
                ' Only SmartGraphicDrawable gets an anchor clause. While the anchor is being
                ' placed it shows the live cursor position. Otherwise it shows the stored anchor
                ' as is, without a canvas offset, and only when pointer mode is checked.
                If TypeOf zBase Is SmartGraphicDrawable Then
                    Dim sm = DirectCast(zBase, SmartGraphicDrawable)
                    If isSettingAnchor Then
                        ' Cursor.Position is in screen coordinates. PointToClient brings it into
                        ' form coordinates before the canvas origin is subtracted.
                        Dim mPos As Point = PointToClient(Cursor.Position)
                        Dim ax As Integer = mPos.X - canvasBounds.Left
                        Dim ay As Integer = mPos.Y - canvasBounds.Top
                        anchorText = $", Anchor: ({ax}, {ay})"
                    ElseIf chkPointerMode.Checked Then
                        anchorText = $", Anchor: ({sm.Anchor.X}, {sm.Anchor.Y})"
                    End If
                End If

                ' 5.3) Build the “Image: filename.png” clause (if any)
                Dim mediaText As String = ""
                If Not String.IsNullOrEmpty(zBase.ImagePath) Then
                    ' Show only the file name (no directory):
                    mediaText = $", Image: {System.IO.Path.GetFileName(zBase.ImagePath)}"
                End If

                ' 5.4) Combine into the status text:
                lblSelectionInfo.Text = _
                $"Selected: {sb}{anchorText}, Z-Order {(zOrder + 1)} of {DrawableControls.Count}{mediaText}"
            Else
                ' With several controls selected, only the joined per-control list is shown.
                lblSelectionInfo.Text = "Selected: " & sb
            End If

        End If


    End Sub

    ''' <summary>
    ''' Holding Shift while closing skips the unsaved-changes prompt. If the prompt declines, the
    ''' close is cancelled before the inspector is touched, so it stays open.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not ((Control.ModifierKeys And Keys.Shift) = Keys.Shift) Then
            If Not ConfirmCloseWithUnsavedChanges() Then
                e.Cancel = True
                Return
            End If
        End If

        ' The inspector window is closed, disposed and the field cleared, so the field never
        ' points at a disposed form after this one closes.
        If _ProfileInspectorFormm IsNot Nothing Then
            _ProfileInspectorFormm.Close()
            _ProfileInspectorFormm.Dispose()
            _ProfileInspectorFormm = Nothing
        End If

        MyBase.OnFormClosing(e)
    End Sub


    ''' <summary>
    ''' Applies one chosen image file to every selected control and mirrors the result into each
    ''' control's ControlDefinition. Nothing happens without a selection or when the dialog is
    ''' cancelled.
    ''' </summary>
    Private Sub btnLoadImage_Click(sender As Object, e As EventArgs) Handles btnLoadImage.Click
        If selectedControls.Count = 0 Then
            MessageBox.Show("Please select one or more controls to apply the image.", "No Selection", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim ofd As New OpenFileDialog With {
            .Filter = "Image Files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp",
            .Title = "Select Image File"
        }

        If ofd.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        Try
            ' We accumulate all loaded non‐masked “other” files here:
            Dim loadedOtherFiles As List(Of String) = New List(Of String)()

            ' Image.FromStream needs its stream kept open while the image is used, so all use of
            ' the image stays nested inside this Using.
            Using fs As New FileStream(ofd.FileName, FileMode.Open, FileAccess.Read)
                Dim loadedImage As Image = Image.FromStream(fs)
                ' Downscales to fit the canvas when larger. It may return the same instance, so
                ' loadedImage may or may not be the stream-backed image.
                loadedImage = ResizeImageIfTooLarge(loadedImage, canvasBounds.Width, canvasBounds.Height)

                ' The image is disposed when this block ends, after every selected control has
                ' been given it through SetImageFromMemory.
                Using loadedImage
                    For Each ctrlAbstract As DrawableControlAbstract In selectedControls
                        ' ImagePath keeps only the file name, while SourceImagePath keeps the full
                        ' chosen path.
                        Dim fileName As String = Path.GetFileName(ofd.FileName)

                        ' --- multi‐draw EyeControl? --- 
                        If TypeOf ctrlAbstract Is EyeDrawable Then
                            ' Standard path: load full “other” image
                            Dim ctrlEye As EyeDrawable = DirectCast(ctrlAbstract, EyeDrawable)
                            ' Eye controls keep their current size. Their image scale is reset to
                            ' 1.0 instead.
                            ctrlEye.SetImageFromMemory(loadedImage)
                            ctrlEye.ImagePath = fileName
                            ctrlEye.SourceImagePath = ofd.FileName
                            ctrlEye.EyeImageScale = 1.0

                        Else
                            ' --- standard path for non‐Eye controls ---
                            ctrlAbstract.SetImageFromMemory(loadedImage)
                            ctrlAbstract.ImagePath = fileName
                            ' Other controls take the (possibly downscaled) image dimensions as
                            ' their size.
                            ctrlAbstract.Size = loadedImage.Size() 'resize to image dims
                            ctrlAbstract.SourceImagePath = ofd.FileName

                            If TypeOf ctrlAbstract Is SmartGraphicDrawable Then
                                ' The anchor is recentred on the new size by integer division,
                                ' e.g. a 301×200 image gives (150, 100).
                                ctrlAbstract.Anchor = New Point(loadedImage.Size.Width \ 2, loadedImage.Size.Height \ 2)
                            End If
                        End If

                        ' Update the ControlDefinition so CurrentProfile reflects the change:
                        Dim confControl As ControlDefinition =
                            CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = ctrlAbstract.ID)

                        ' A drawable without a matching definition is updated only in memory.
                        ' Position is not copied, since it did not change here.
                        If confControl IsNot Nothing Then
                            confControl.ImagePath = ctrlAbstract.ImagePath
                            confControl.SourceImagePath = ctrlAbstract.SourceImagePath
                            confControl.Size = ctrlAbstract.Size()
                            confControl.Anchor = ctrlAbstract.Anchor

                            If TypeOf ctrlAbstract Is EyeDrawable Then
                                Dim cets As EyeDrawable = DirectCast(ctrlAbstract, EyeDrawable)
                                confControl.EyeImageScale = cets.EyeImageScale
                            End If
                        End If

                    Next

                    Invalidate()

                End Using
            End Using
            ' Undo, unsaved and button-state updates run once for the whole selection, and only if
            ' no exception occurred. On an unreadable file the error box is shown and these calls
            ' are skipped.
            CaptureUndoState("Load Image")
            MarkUnsavedChanges()
            UpdateButtonStates()

        Catch ex As Exception
            MessageBox.Show("Failed to load image: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Clears images on the selection. SmartGraphic controls lose their image and return to an
    ''' 80×80 box anchored at (40, 40). Eye controls keep their size and get LoadImage(Nothing). Any
    ''' other type only has its definition paths cleared.
    ''' </summary>
    Private Sub btnResetImage_Click(sender As Object, e As EventArgs) Handles btnResetImage.Click
        If selectedControls.Count = 0 Then
            MessageBox.Show("Please select one or more controls to reset their image.", "No Selection",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        For Each ctrlAbstract As DrawableControlAbstract In selectedControls

            If TypeOf ctrlAbstract Is SmartGraphicDrawable Then
                Dim ctrl As SmartGraphicDrawable = DirectCast(ctrlAbstract, SmartGraphicDrawable)
                ctrl.DisposeImage()
                ctrl.ImagePath = Nothing
                ctrl.SourceImagePath = Nothing
                ctrlAbstract.Size = New Size(80, 80)
                ctrlAbstract.Anchor = New Point(ctrlAbstract.Size.Width \ 2, ctrlAbstract.Size.Height \ 2)
            ElseIf TypeOf ctrlAbstract Is EyeDrawable Then
                Dim ctrl As EyeDrawable = DirectCast(ctrlAbstract, EyeDrawable)
                ctrl.ImagePath = Nothing
                ctrl.SourceImagePath = Nothing
                ctrl.LoadImage(Nothing)
            End If

            ' Update the corresponding ControlDefinition
            Dim confControl As ControlDefinition =
            CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = ctrlAbstract.ID)
            ' The definition takes the drawable's current size and anchor, which for Eye controls
            ' are whatever they already were.
            If confControl IsNot Nothing Then
                confControl.ImagePath = Nothing
                confControl.SourceImagePath = Nothing
                confControl.Size = ctrlAbstract.Size()
                confControl.Anchor = ctrlAbstract.Anchor
            End If
        Next

        Invalidate()
        CaptureUndoState("Revert to Default Image")
        UpdateButtonStates()
    End Sub


    ' Helper function to resize image if it exceeds max dimensions
    Public Function ResizeImageIfTooLarge(originalImage As Image, maxWidth As Integer, maxHeight As Integer) As Image
        ' Returns the original instance untouched when it already fits, so callers cannot assume a
        ' new object comes back.
        If originalImage.Width <= maxWidth AndAlso originalImage.Height <= maxHeight Then
            Return originalImage
        End If

        ' One uniform factor keeps the aspect ratio, e.g. 1600×900 into 800×600 gives min(0.5,
        ' 0.667) = 0.5 and 800×450. CInt rounds to the nearest integer.
        Dim scale As Double = Math.Min(CDbl(maxWidth) / originalImage.Width, CDbl(maxHeight) / originalImage.Height)
        Dim newWidth = CInt(originalImage.Width * scale)
        Dim newHeight = CInt(originalImage.Height * scale)

        ' The scaled copy is a new Bitmap, and the original is left to the caller.
        Dim resized As New Bitmap(newWidth, newHeight)
        Using g = Graphics.FromImage(resized)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(originalImage, 0, 0, newWidth, newHeight)
        End Using

        Return resized
    End Function


    ''' <summary>
    ''' Toolbox labels carry their control type name in Tag. That string is the drag payload later
    ''' parsed by AddControlToCanvas.
    ''' </summary>
    Private Sub ToolboxItem_MouseDown(sender As Object, e As MouseEventArgs)
        Dim lbl = TryCast(sender, Label)
        If lbl IsNot Nothing AndAlso lbl.Tag IsNot Nothing Then
            toolboxPanel.DoDragDrop(lbl.Tag.ToString(), DragDropEffects.Copy)
        End If
    End Sub

    ''' <summary>
    ''' File drops and string payloads show a copy cursor. Anything else gets None, so no drop is
    ''' allowed.
    ''' </summary>
    Private Sub Me_DragEnter(sender As Object, e As DragEventArgs)
        ' We only accept file‐drop here:
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
            Return
        End If

        ' Allow toolbox items (string format) to drop as before:
        If e.Data.GetDataPresent(DataFormats.StringFormat) Then
            e.Effect = DragDropEffects.Copy
            Return
        End If

        e.Effect = DragDropEffects.None
    End Sub

    Private Sub Me_DragDrop(sender As Object, e As DragEventArgs)
        ' A drop ends any in-progress control drag or rubberband, so that state is cleared first.
        isDraggingControls = False
        isRubberbandSelecting = False
        dragStartPositions.Clear()

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            ' DragEventArgs X/Y are screen coordinates and are converted to client coordinates for
            ' the canvas test.
            HandleImageFileDrop(files, Me.PointToClient(New Point(e.X, e.Y)))
            ' Returns early because HandleImageFileDrop records its own undo, unsaved state and
            ' button updates.
            Return
        End If

        If e.Data.GetDataPresent(DataFormats.StringFormat) Then
            Dim dataStr As String = e.Data.GetData(DataFormats.StringFormat).ToString()
            Dim dropPoint = Me.PointToClient(New Point(e.X, e.Y))

            ' Drops over the right-hand panel, and unknown types, return before
            ' MarkUnsavedChanges.
            If pnlRightControls.Bounds.Contains(dropPoint) Then Return
            If Not AddControlToCanvas(dataStr, dropPoint) Then Return
        End If

        UpdateButtonStates()
        MarkUnsavedChanges()
    End Sub

    ''' <summary>
    ''' Validates the drop location, keeps only supported image files, and creates one SmartGraphic
    ''' per image, all centred on the same drop point.
    ''' </summary>
    Private Sub HandleImageFileDrop(files As IEnumerable(Of String), dropPoint As Point)
        If files Is Nothing Then Return

        Dim allowedBounds As Rectangle = canvasBounds

        ' The drop point must fall inside canvasBounds. Both values are in client coordinates.
        If Not allowedBounds.Contains(dropPoint) Then
            MessageBox.Show("Please drop image files inside the canvas area.", "Invalid Drop Location",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Unsupported files are skipped silently. If none remain, the only feedback is a beep.
        Dim images As List(Of String) = files.Where(AddressOf IsSupportedImageFile).ToList()
        If images.Count = 0 Then
            Beep()
            Return
        End If

        ' Each call replaces the selection, so only the last image's control ends up selected. A
        ' single undo snapshot covers all of them.
        For Each imgPath In images
            AddSmartGraphicFromImage(imgPath, dropPoint)
        Next

        CaptureUndoState("Drop Image")
        MarkUnsavedChanges()
        UpdateButtonStates()
        Invalidate()
        ' Activate brings the form forward, since dragging from another window leaves focus there.
        Activate()
    End Sub

    ' Create a new SmartGraphicDrawable, sized to the image,
    ' position it at the drop point, register it in memory and in the saved profile definitions
    Private Sub AddSmartGraphicFromImage(imagePath As String, dropPoint As Point)
        ' ensure there is a profile to add to
        If CurrentProfile Is Nothing Then
            ' Runs the New menu handler to create a profile when none exists.
            mnuNew_Click(Me, EventArgs.Empty)
        End If

        ' load original image
        Dim img As Image
        Using fs = New FileStream(imagePath, FileMode.Open, FileAccess.Read)
            img = Image.FromStream(fs)
            img = ResizeImageIfTooLarge(img, canvasBounds.Width, canvasBounds.Height)

        End Using

        Using img
            ' build in-memory drawable
            Dim ctrl = New SmartGraphicDrawable()
            ctrl.ID = GetNextAvailableControlID()
            ctrl.ParentForm = Me
            ctrl.ImagePath = Path.GetFileName(imagePath)
            ctrl.SourceImagePath = imagePath
            ctrl.Size = img.Size()
            ' The anchor is in the drawable's own coordinates, here its centre.
            ctrl.Anchor = New Point(img.Width \ 2, img.Height \ 2) '  -> center
            ' Centres the control on the drop point, e.g. drop (400, 300) with a 200×100 image
            ' gives Position (300, 250).
            ctrl.Position = New Point(dropPoint.X - ctrl.Size.Width \ 2, dropPoint.Y - ctrl.Size.Height \ 2) ' center at drop
            ' The new control goes above all others: the highest existing ZOrder plus one, or 0 on
            ' an empty canvas.
            ctrl.ZOrder = If(m_drawableControls.Count = 0, 0, Me.DrawableControls.Max(Function(c) c.ZOrder) + 1) ' assign next Z-order
            ctrl.LoadImage(Nothing)
            ' add to in-memory list
            m_drawableControls.Add(ctrl)

            ' add to profile definitions
            If CurrentProfile.Controls Is Nothing Then
                CurrentProfile.Controls = New List(Of ControlDefinition)
            End If

            ' The definition stores a canvas-relative position, e.g. (300, 250) with canvasBounds
            ' at (20, 40) becomes (280, 210).
            CurrentProfile.Controls.Add(New ControlDefinition With {
            .ID = ctrl.ID,
            .Type = ControlType.SmartGraphic,
            .Position = New Point(ctrl.Position.X - canvasBounds.Left, ctrl.Position.Y - canvasBounds.Top), ' relative to canvas origin
            .Size = ctrl.Size,
            .ZOrder = ctrl.ZOrder,
            .ImagePath = ctrl.ImagePath,
            .SourceImagePath = ctrl.SourceImagePath,
            .Anchor = ctrl.Anchor,
            .IsPointer = False,
            .SmartDisplayMode = ctrl.DisplayMode,
            .MaintainAspectRatio = ctrl.MaintainAspectRatio,
            .ScaleWithForm = True
        })

            ' select the new drawable
            selectedControls.Clear()
            ' The new control becomes the sole selection.
            selectedControls.Add(ctrl)

        End Using
    End Sub

    ''' <summary>
    ''' The extension check ignores case, so ".PNG" passes, and a path without an extension fails.
    ''' </summary>
    Private Function IsSupportedImageFile(filePath As String) As Boolean
        Dim ext = System.IO.Path.
                  GetExtension(filePath).
                  ToLowerInvariant()
        Return ext = ".png" OrElse
                ext = ".jpg" OrElse
                ext = ".jpeg" OrElse
                ext = ".bmp"
    End Function


    ''' <returns>True if successful, False if we bailed out (unknown type etc.)</returns>
    Private Function AddControlToCanvas(controlTypeString As String, location As Point) As Boolean
        ' Convert the string into our ControlType enum
        Dim wantedType As ControlType
        ' Enum.TryParse ignores case and also accepts numeric strings. A parsed type other than
        ' Eye or SmartGraphic creates no drawable below.
        If Not [Enum].TryParse(controlTypeString, True, wantedType) Then
            MessageBox.Show("Unknown control type: " & controlTypeString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' — Ensure a profile is loaded
        If CurrentProfile Is Nothing Then
            ' Without a profile, a blank custom one is created inline, with its design height
            ' taken from the current canvas height.
            CurrentProfile = New EyeProfileStructure With {
        .Id = Guid.NewGuid().ToString(),
        .Name = "Untitled Profile",
        .Description = "",
        .Type = ProfileType.Custom,
        .IsCustom = True,
        .Controls = New List(Of ControlDefinition)(),
        .DesignHeight = Me.canvasBounds.Height,
        .ProfileWidthPercentage = 1.0,
        .ScaleWithForm = True
        }
        End If

        If CurrentProfile.Controls Is Nothing Then
            CurrentProfile.Controls = New List(Of ControlDefinition)()
        End If

        ' — Create in‐memory drawable
        Dim newCtrl As DrawableControlAbstract = Nothing

        Select Case wantedType
            Case ControlType.Eye
                Dim ec As New EyeDrawable() With {
                .PupilSizeFactor = 0.25,
                .EyeImageScale = 1.0,
                .DrawBorder = True,
                .ImagePath = Nothing,
                .SourceImagePath = Nothing
            }
                newCtrl = ec

            Case ControlType.SmartGraphic
                newCtrl = New SmartGraphicDrawable()

        End Select

        ' When no drawable was created, an undo state is still recorded and True is returned, so
        ' the drop handler continues with its button and unsaved updates.
        If newCtrl Is Nothing Then
            CaptureUndoState("")
            Return True
        End If

        ' — Initialize in‐memory properties (position/ZOrder first)
        newCtrl.Position = location
        newCtrl.Size = New Size(80, 80)
        newCtrl.ZOrder = DrawableControls.Count + 1
        newCtrl.ParentForm = Me
        ' An ID is assigned only if the new drawable does not already carry one.
        If String.IsNullOrEmpty(newCtrl.ID) Then
            newCtrl.ID = GetNextAvailableControlID()
        End If

        ' If the concrete type still supports images, clear them initially:
        newCtrl.LoadImage(Nothing)

        ' For the default 80×80 size the anchor becomes (40, 40).
        If newCtrl.Size.Width > 0 AndAlso newCtrl.Size.Height > 0 Then
            ' Choose the anchor as the center of the drawable:
            newCtrl.Anchor = New Point(newCtrl.Size.Width \ 2, newCtrl.Size.Height \ 2)
        End If

        ' — Add drawable into canvas list
        m_drawableControls.Add(newCtrl)

        ' A definition is added only when none has this ID. An existing one is left unchanged.
        Dim existingDef As ControlDefinition = CurrentProfile.Controls.FirstOrDefault(Function(c) c.ID = newCtrl.ID)
        If existingDef Is Nothing Then
            Dim newDef As New ControlDefinition With {
            .ID = newCtrl.ID,
            .Type = wantedType,
            .Position = New Point(newCtrl.Position.X - canvasBounds.Left, newCtrl.Position.Y - canvasBounds.Top),
            .Size = newCtrl.Size,
            .ZOrder = newCtrl.ZOrder,
            .ScaleWithForm = True
        }

            If TypeOf newCtrl Is EyeDrawable Then
                Dim ec = DirectCast(newCtrl, EyeDrawable)
                newDef.PupilSize = ec.PupilSizeFactor
                ' The eye image scale is passed through EyeConstants.NormalizeEyeImageScale before
                ' being stored.
                newDef.EyeImageScale = EyeConstants.NormalizeEyeImageScale(ec.EyeImageScale)
                newDef.ImagePath = ec.ImagePath
                newDef.SourceImagePath = ec.SourceImagePath
            ElseIf TypeOf newCtrl Is SmartGraphicDrawable Then
                Dim sc = DirectCast(newCtrl, SmartGraphicDrawable)
                newDef.IsPointer = sc.IsPointer
                newDef.SmartDisplayMode = sc.DisplayMode
                newDef.ImagePath = sc.ImagePath
                newDef.SourceImagePath = sc.SourceImagePath
            End If

            CurrentProfile.Controls.Add(newDef)

        End If

        selectedControls.Clear()
        selectedControls.Add(newCtrl)

        '' — Mark that we have unsaved changes and update buttons
        MarkUnsavedChanges()
        UpdateButtonStates()

        ' — Finally, repaint
        Invalidate()

        CaptureUndoState("")
        Return True
    End Function


    ''' <summary>
    ''' Returns the full chosen path, or Nothing on cancel. Its filter omits *.jpeg, which the Load
    ''' Image button's filter includes.
    ''' </summary>
    Private Function ShowImageDialog() As String
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Image Files (*.png;*.jpg;*.bmp)|*.png;*.jpg;*.bmp"
            ofd.Title = "Select Image File"
            If ofd.ShowDialog() = DialogResult.OK Then
                Return ofd.FileName
            End If
        End Using

        ' User cancelled the dialog. 
        Return Nothing
    End Function


    ''' <summary>
    ''' Paint order sets what ends up on top: controls in ascending ZOrder (higher drawn later, so
    ''' on top), optional borders, dots for all controls, selection outlines, the rubberband, and
    ''' canvas guide lines last.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Draw every control (interior + optional dot) in Z-order
        For Each ctrl In DrawableControls.OrderBy(Function(c) c.ZOrder)
            ctrl.Draw(e.Graphics, ShowDots)

            ' (2) draw a thin 1px black border around its own rectangle, if ShowBorder is enabled
            If ShowBorder Then
                ' Borders and outlines use each drawable's client-space Position and Size
                ' directly.
                Dim borderRect As New Rectangle(ctrl.Position.X, ctrl.Position.Y, ctrl.Size.Width, ctrl.Size.Height)
                Using borderPen As New Pen(Color.Black, 1)
                    e.Graphics.DrawRectangle(borderPen, borderRect)
                End Using
            End If
        Next

        ' Draw dots if ShowDots is set
        If ShowDots Then
            For Each ctrl In DrawableControls
                ctrl.DrawDots(e.Graphics)
            Next
        End If

        ' Draw solid blue selection outlines
        For Each ctrl In DrawableControls
            If selectedControls.Contains(ctrl) Then
                Dim outlineRect As New Rectangle(ctrl.Position.X, ctrl.Position.Y, ctrl.Size.Width, ctrl.Size.Height)
                Using selPen As New Pen(Color.Blue, 2)
                    e.Graphics.DrawRectangle(selPen, outlineRect)
                End Using
            End If
        Next

        If isRubberbandSelecting Then
            ' Draw dashed blue rubberband rectangle
            Using bandPen As New Pen(Color.Blue) With {.DashStyle = Drawing2D.DashStyle.Dash}
                e.Graphics.DrawRectangle(bandPen, rubberbandRect)
            End Using
        End If

        DrawCanvasGuideLines(e.Graphics)

    End Sub

#Region "Mouse Events"

    ''' <summary>
    ''' A left press picks the clicked control, updates the selection, and either starts a
    ''' rubberband or records start positions for a drag. In anchor-setting mode a left press
    ''' returns here, skipping the base handler as well.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then

            If isSettingAnchor Then Return

            Dim clickedControl As DrawableControlAbstract = Nothing

            'clear flag at start of press so first click always sticks
            dragHasMoved = False

            'we hit the group bounding-box border in full-canvas coords
            Dim border = HitSelectedBorder(e.Location)
            If border IsNot Nothing Then
                clickedControl = border
            Else
                ' Otherwise the topmost hit wins, because controls are searched from highest
                ' ZOrder down.
                clickedControl = DrawableControls.
                            OrderByDescending(Function(c) c.ZOrder).
                            FirstOrDefault(Function(x) x.HitTest(e.Location))

            End If

            ' Start or update rubberband selection
            groupResizeMgr.HideHandles()
            ' A rubberband starts only on empty space with no modifier keys. An empty click with
            ' Ctrl keeps the selection, while one with another modifier clears it.
            If clickedControl Is Nothing AndAlso (ModifierKeys = Nothing) Then
                isRubberbandSelecting = True
                rubberbandStart = e.Location
                rubberbandRect = New Rectangle(e.Location, New Size(0, 0))
            Else
                ' Ctrl-clicking an already-selected control only arms its removal, so the press
                ' can still drag the whole selection. pendingCtrlToggleOff carries the removal on
                ' to mouse-up.
                If (ModifierKeys And Keys.Control) = Keys.Control Then
                    pendingCtrlToggleOff = Nothing
                    pendingCtrlToggleOffArmed = False

                    If clickedControl IsNot Nothing Then
                        If selectedControls.Contains(clickedControl) Then

                            ' Arm deletion; defer until MouseUp.
                            pendingCtrlToggleOff = clickedControl
                            pendingCtrlToggleOffArmed = True

                        Else
                            selectedControls.Add(clickedControl)

                        End If

                    End If

                Else

                    pendingCtrlToggleOff = Nothing
                    pendingCtrlToggleOffArmed = False

                    ' A plain click on an already-selected control keeps the whole group selected,
                    ' so it can be dragged together.
                    If clickedControl Is Nothing OrElse Not selectedControls.Contains(clickedControl) Then
                        selectedControls.Clear()

                        If clickedControl IsNot Nothing Then
                            selectedControls.Add(clickedControl)
                        End If

                    End If

                End If

                ' record original positions for dragging
                dragStartMousePos = e.Location
                ' Start positions are snapshotted per control, so drag offsets are applied from
                ' the original spots rather than accumulated.
                dragStartPositions.Clear()
                For Each ctrl In selectedControls
                    dragStartPositions(ctrl) = ctrl.Position
                Next

                isDraggingControls = selectedControls.Count > 0
                If isDraggingControls Then
                    lastDragMousePos = e.Location        ' initialize drag base
                    ' Capturing the mouse keeps move events arriving even when the pointer leaves
                    ' the form during the drag.
                    Capture = True  'ensures OnMouseMove will get called

                    ctrlDragHasDuplicated = False
                    ctrlDragOriginalSelection = Nothing
                End If

            End If

            UpdateButtonStates()

            Invalidate()

        End If

        ' Runs for any button. If the anchor targets are empty or any has been removed from the
        ' canvas, anchor mode is cancelled.
        If isSettingAnchor Then
            ' Ensure anchorTargets still refers to a valid, existing drawable
            If anchorTargets Is Nothing OrElse anchorTargets.Count = 0 OrElse
                anchorTargets.Any(Function(ctrl) Not DrawableControls.Contains(ctrl)) Then

                CancelAnchor(False) ' Cancel anchor mode gracefully
            End If
        End If

        MyBase.OnMouseDown(e)

    End Sub

#End Region

End Class
