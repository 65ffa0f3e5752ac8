Option Strict On
Option Explicit On

' Provides uniform (aspect-locked) resizing for one or many selected drawables using corner handles.
Public Class GroupResizeManager

    ' -------------------- Fields --------------------
    Private ReadOnly editorForm As ProfileEditorForm
    Private cornerHandles As New List(Of Panel)()  ' Collection of tiny square handle panels (TopLeft, TopRight, BottomLeft, BottomRight)
    Private currentTarget As DrawableControlAbstract = Nothing        ' Primary control (the one whose handles are currently shown)

    Private isResizing As Boolean = False                             ' True while user is dragging a corner
    Private activeCornerTag As String = ""                          ' Tag ("TopLeft", ...) currently being dragged

    ' Snapshot of each selected drawable's rectangle at the start of the drag.
    ' Keyed by ID so resizes are based on original geometry, not incremental.
    Private startRectsById As New Dictionary(Of String, Rectangle)(StringComparer.OrdinalIgnoreCase)

    Private canvasBounds As Rectangle                               ' Bounds within which resizing is clamped (usually whole editor client area)
    Private minSize As Integer = 1                                  ' Minimum allowed width/height for any member


    ' -------------------- Constructors --------------------

    Public Sub New(editor As ProfileEditorForm, canvasRect As Rectangle)
        editorForm = editor
        canvasBounds = canvasRect

        InitializeHandles()
    End Sub


    ' Create hidden handles at each corner.
    Private Sub InitializeHandles()
        ' Order matters: ShowHandlesFor places handles by index 0 to 3 in exactly this order.
        Dim corners = {"TopLeft", "TopRight", "BottomLeft", "BottomRight"}
        For Each cornerTag As String In corners
            Dim handle As New Panel With {
                .Size = New Size(10, 10),
                .BackColor = Color.Red,
                .Visible = False,
                .Tag = cornerTag,
                .Cursor = Cursors.SizeAll
            }
            ' All four handles share these handlers, and the panel's Tag tells them which corner
            ' is being dragged.
            AddHandler handle.MouseDown, AddressOf Handle_MouseDown
            AddHandler handle.MouseMove, AddressOf Handle_MouseMove
            AddHandler handle.MouseUp, AddressOf Handle_MouseUp
            ' As children of the editor form, the handles use the same client coordinates as
            ' drawable Position.
            editorForm.Controls.Add(handle)
            cornerHandles.Add(handle)
        Next
    End Sub


    ' -------------------- Show/Hide --------------------
    Public Sub ShowHandlesFor(target As DrawableControlAbstract)
        currentTarget = target
        If target Is Nothing Then
            HideHandles()
            Return
        End If

        Dim rect = target.Position
        Dim size = target.Size

        cornerHandles(0).Location = New Point(rect.X, rect.Y)
        ' Handles are 10 px squares, inset by 10 on the right and bottom so all four sit inside
        ' the control's bounds.
        cornerHandles(1).Location = New Point(rect.X + size.Width - 10, rect.Y)
        cornerHandles(2).Location = New Point(rect.X, rect.Y + size.Height - 10)
        cornerHandles(3).Location = New Point(rect.X + size.Width - 10, rect.Y + size.Height - 10)

        For Each h As Control In cornerHandles
            h.Visible = True
            ' Keeps the handles above other child controls so they stay clickable.
            h.BringToFront()
        Next
    End Sub


    Public Sub HideHandles()
        For Each h As Control In cornerHandles
            h.Visible = False
        Next
        currentTarget = Nothing
    End Sub


    ' -------------------- Mouse Handlers --------------------
    Private Sub Handle_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse currentTarget Is Nothing Then Return
        activeCornerTag = CType(CType(sender, Panel).Tag, String)
        isResizing = True

        ' Snapshot rectangles for uniform (aspect preserving) scaling.
        startRectsById.Clear()
        ' An empty selection means single-control mode. A control without an ID gets no snapshot
        ' and is not resized.
        If editorForm.SelectedDrawables.Count = 0 Then
            ' Single control path: snapshot just the current target if it has an ID.
            If Not String.IsNullOrEmpty(currentTarget.ID) Then
                startRectsById(currentTarget.ID) = New Rectangle(currentTarget.Position, currentTarget.Size)
            End If
        Else
            ' Multi-select path: snapshot every selected control.
            For Each selCtl In editorForm.SelectedDrawables
                If Not String.IsNullOrEmpty(selCtl.ID) Then
                    startRectsById(selCtl.ID) = New Rectangle(selCtl.Position, selCtl.Size)
                End If
            Next
            ' Safety net: if the current target wasn't part of the selection yet, add it.
            If Not String.IsNullOrEmpty(currentTarget.ID) AndAlso Not startRectsById.ContainsKey(currentTarget.ID) Then
                startRectsById(currentTarget.ID) = New Rectangle(currentTarget.Position, currentTarget.Size)
            End If
        End If
        ' Capture keeps MouseMove arriving at this handle after the pointer leaves its 10 px area.
        ' MouseMove ignores events once capture is lost.
        CType(sender, Panel).Capture = True
    End Sub


    Private Sub Handle_MouseMove(sender As Object, e As MouseEventArgs)
        If Not isResizing OrElse currentTarget Is Nothing OrElse Not CType(sender, Panel).Capture Then Return

        ' Cursor.Position is used because e is relative to the small handle panel, not the form.
        Dim mousePos As Point = editorForm.PointToClient(Cursor.Position)

        ' Retrieve the BASE (starting) rect we captured for the current target at mouse-down.
        ' This prevents incremental drift and allows uniform scaling from the original geometry.
        Dim baseRect As Rectangle
        If Not startRectsById.TryGetValue(currentTarget.ID, baseRect) Then
            ' Fallback (should normally not happen) - treat current rect as base.
            baseRect = New Rectangle(currentTarget.Position, currentTarget.Size)
            startRectsById(currentTarget.ID) = baseRect
        End If

        ' Fixed (opposite) corner stays anchored; dragged corner moves to follow mouse.
        Dim fixedCorner As Point = GetFixedCorner(baseRect, activeCornerTag)
        ' Only the dragged point is clamped to the client area. The fixed corner comes from the
        ' base rect and can lie outside it.
        Dim dragPt As Point = ClampToCanvas(mousePos)

        ' Compute raw desired width/height based on distance from fixed corner to mouse.
        Dim desiredW As Integer = Math.Max(minSize, Math.Abs(dragPt.X - fixedCorner.X))
        ' Abs makes a drag past the fixed corner grow the rect again instead of flipping it.
        ' minSize keeps both scale factors above zero.
        Dim desiredH As Integer = Math.Max(minSize, Math.Abs(dragPt.Y - fixedCorner.Y))

        ' Determine scale factors for each axis relative to the base rect size.
        Dim scaleX As Double = CDbl(desiredW) / CDbl(Math.Max(1, baseRect.Width))
        Dim scaleY As Double = CDbl(desiredH) / CDbl(Math.Max(1, baseRect.Height))

        ' Use the dominant axis as a single uniform factor so all selected controls share the same scale.
        Dim uniformScale As Double = Math.Max(scaleX, scaleY)

        ' Width/height always derive from their own BASE rect so there is no cumulative error.
        If editorForm.SelectedDrawables.Count = 0 Then
            ' Single control: resize the current target only.
            Dim baseRectForPrimary As Rectangle
            If Not startRectsById.TryGetValue(currentTarget.ID, baseRectForPrimary) Then
                baseRectForPrimary = baseRect
            End If
            ' Example: base 100x50 dragged to 150x60 from the fixed corner gives scaleX 1.5 and
            ' scaleY 1.2. The uniform factor is 1.5, so the new size is 150x75, covering the
            ' pointer on both axes.
            Dim newWidthPrimary As Integer = Math.Max(minSize, CInt(baseRectForPrimary.Width * uniformScale))
            Dim newHeightPrimary As Integer = Math.Max(minSize, CInt(baseRectForPrimary.Height * uniformScale))
            Dim newPosPrimary As Point = Reanchor(baseRectForPrimary, newWidthPrimary, newHeightPrimary, activeCornerTag)
            currentTarget.Size = New Size(newWidthPrimary, newHeightPrimary)
            currentTarget.Position = newPosPrimary
            editorForm.SyncControlDefinitionFromDrawable(currentTarget)
        Else
            ' Multi-select: apply the same uniform factor to every selected control.
            For Each ctl In editorForm.SelectedDrawables
                Dim memberRect As Rectangle
                If Not String.IsNullOrEmpty(ctl.ID) AndAlso startRectsById.TryGetValue(ctl.ID, memberRect) Then
                    Dim newW As Integer = Math.Max(minSize, CInt(memberRect.Width * uniformScale))
                    Dim newH As Integer = Math.Max(minSize, CInt(memberRect.Height * uniformScale))
                    Dim newPos As Point = Reanchor(memberRect, newW, newH, activeCornerTag)
                    ctl.Size = New Size(newW, newH)
                    ctl.Position = newPos
                    editorForm.SyncControlDefinitionFromDrawable(ctl)
                End If
            Next
        End If

        ' Moves the handles to follow the resized primary target on every move.
        ShowHandlesFor(currentTarget)
        editorForm.Invalidate()
        editorForm.UpdateStatusBar()
    End Sub

    ''' <summary>
    ''' Undo state is captured only here, so a whole drag becomes one undo step. The handles are
    ''' hidden afterwards and must be shown again by the caller.
    ''' </summary>
    Private Sub Handle_MouseUp(sender As Object, e As MouseEventArgs)
        isResizing = False
        CType(sender, Panel).Capture = False

        ' Clear start rect snapshots
        startRectsById.Clear()

        editorForm.MarkUnsavedChanges()
        editorForm.UpdateStatusBar()
        editorForm.CaptureUndoState("")
        HideHandles()
    End Sub

    ' -------------------- Helpers --------------------
    Private Function GetFixedCorner(rect As Rectangle, cornerTag As String) As Point
        Select Case cornerTag
            Case "TopLeft" : Return New Point(rect.Right, rect.Bottom)
            Case "TopRight" : Return New Point(rect.Left, rect.Bottom)
            Case "BottomLeft" : Return New Point(rect.Right, rect.Top)
            Case "BottomRight" : Return New Point(rect.Left, rect.Top)
            Case Else : Return rect.Location
        End Select
    End Function

    Private Function GetDragCorner(rect As Rectangle, cornerTag As String) As Point
        Select Case cornerTag
            Case "TopLeft" : Return New Point(rect.Left, rect.Top)
            Case "TopRight" : Return New Point(rect.Right, rect.Top)
            Case "BottomLeft" : Return New Point(rect.Left, rect.Bottom)
            Case "BottomRight" : Return New Point(rect.Right, rect.Bottom)
            Case Else : Return rect.Location
        End Select
    End Function


    Private Function ClampToCanvas(pt As Point) As Point
        Dim bounds As New Rectangle(Point.Empty, editorForm.ClientSize)
        Dim clampedX As Integer = Math.Max(bounds.Left, Math.Min(bounds.Right, pt.X))
        Dim clampedY As Integer = Math.Max(bounds.Top, Math.Min(bounds.Bottom, pt.Y))
        Return New Point(clampedX, clampedY)
    End Function

    ' Reposition so the opposite (fixed) corner stays visually anchored
    Public Shared Function Reanchor(startRect As Rectangle, newW As Integer, newH As Integer, cornerTag As String) As Point
        Select Case cornerTag
            Case "TopLeft" : Return New Point(startRect.Right - newW, startRect.Bottom - newH)
            Case "TopRight" : Return New Point(startRect.Left, startRect.Bottom - newH)
            Case "BottomLeft" : Return New Point(startRect.Right - newW, startRect.Top)
            Case "BottomRight" : Return New Point(startRect.Left, startRect.Top)
            Case Else : Return startRect.Location
        End Select
    End Function

    ' Resize the drawable from its center. This keeps the control visually fixed to its center point.
    Friend Shared Sub ResizeDrawableFromCenter(ctrl As DrawableControlAbstract, sizeDelta As Integer, Optional minSize As Integer = 1)
        If ctrl Is Nothing Then Return
        ' Keep integer center coordinates so the size stays on pixel boundaries.
        Dim centerX As Integer = ctrl.Position.X + ctrl.Size.Width \ 2
        Dim centerY As Integer = ctrl.Position.Y + ctrl.Size.Height \ 2
        ' Preserve current frame aspect ratio.
        Dim aspectRatio As Double = CDbl(ctrl.Size.Width) / CDbl(Math.Max(1, ctrl.Size.Height))
        ' Apply the requested height delta.
        Dim newHeight As Integer = Math.Max(minSize, ctrl.Size.Height + sizeDelta)
        ' Width is derived from the stable aspect ratio.
        Dim newWidth As Integer = Math.Max(minSize, CInt(newHeight * aspectRatio))
        ' Update the drawable rectangle first so position is based on the final size.
        ctrl.Size = New Size(newWidth, newHeight)
        ' Recompute the top-left so the visible center remains unchanged.
        ctrl.Position = New Point(CInt(centerX - newWidth \ 2), CInt(centerY - newHeight \ 2))
    End Sub
End Class
