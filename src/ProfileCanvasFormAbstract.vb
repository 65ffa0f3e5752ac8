' Base form for profile canvases that keeps a list of drawable items, sends mouse events to the
' topmost item under the cursor when dragging is allowed, and disposes every item when the form
' closes. It also checks that at least half of the form lies on some screen, and otherwise clamps
' it into the working area of the screen whose center is nearest the form's center. Subclasses
' fill in the empty overridable hooks for applying profiles, tracking the mouse and reacting to
' display changes. ActiveProfile is only a second name for CurrentProfile.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Public MustInherit Class ProfileCanvasFormAbstract
    Inherits Form

    ''' <summary>
    ''' The form owns these items: hit tests try them in descending ZOrder, and they are disposed
    ''' and removed when the form closes.
    ''' </summary>
    Protected m_drawableControls As New List(Of DrawableControlAbstract)
    ''' <summary>
    ''' Starts as the profile the registry returns for the id "two_eyes", and ActiveProfile reads
    ''' and writes this same value.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property CurrentProfile As EyeProfileStructure = ProfileRegistry.GetProfileById("two_eyes")
    ' Controls dot visibility
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property ShowDots As Boolean
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowBorder As Boolean = False
    Friend ShowOMonitorImage As Boolean = False


    Protected profileControls As New List(Of Control)
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AllowControlDragging As Boolean = False
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property GlobalMousePosition As Point
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ActiveProfile As EyeProfileStructure
        Get
            Return CurrentProfile
        End Get
        Set(value As EyeProfileStructure)
            CurrentProfile = value
        End Set
    End Property

    Public Overridable Sub HandleDisplaySettingsChanged()
    End Sub

    Public Overridable Sub MouseTimerTick(mousePosition As Point)
    End Sub

    Public Sub ValidatePosition()
        ' The form stays where it is when enough of it is visible; only a mostly off-screen form
        ' is moved.
        If Not IsLocationOnAnyScreen(Me.Location, Me.Size) Then
            Me.Location = GetFallbackLocation(Me.Size)
        End If
    End Sub

    Private Function GetFallbackLocation(size As Size) As Point
        ' Screen 0 is the default, and it is replaced by whichever screen's working-area center is
        ' nearest the form's center.
        Dim closestScreen As Screen = Screen.AllScreens(0)
        Dim minDistance As Double = Double.MaxValue
        Dim formCenter As New Point(Me.Location.X + size.Width \ 2, Me.Location.Y + size.Height \ 2)

        For Each scr In Screen.AllScreens
            Dim workingArea = scr.WorkingArea
            Dim screenCenter As New Point(workingArea.Left + workingArea.Width \ 2, workingArea.Top + workingArea.Height \ 2)
            Dim dx = formCenter.X - screenCenter.X
            Dim dy = formCenter.Y - screenCenter.Y
            ' Plain Euclidean distance; because the test is strict less-than, the earlier screen
            ' wins a tie.
            Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)
            If dist < minDistance Then
                minDistance = dist
                closestScreen = scr
            End If
        Next

        Dim workingArea2 = closestScreen.WorkingArea
        Dim x = Me.Location.X
        Dim y = Me.Location.Y

        ' Each axis is clamped on its own. Example: with a working area from Left 0 to Right 1920,
        ' a form at x 1800 with width 400 gives x 1520. A form wider than the area is aligned to
        ' the right edge, so it starts left of the area.
        If x < workingArea2.Left Then
            x = workingArea2.Left
        ElseIf x + size.Width > workingArea2.Right Then
            x = workingArea2.Right - size.Width
        End If

        If y < workingArea2.Top Then
            y = workingArea2.Top
        ElseIf y + size.Height > workingArea2.Bottom Then
            y = workingArea2.Bottom - size.Height
        End If

        Dim fallback As New Point(x, y)
        Trace.WriteLine($"[{DateTime.Now}] Fallback location determined: {fallback}")
        Return fallback
    End Function

    Private Function IsLocationOnAnyScreen(location As Point, size As Size) As Boolean
        Dim formRec As New Rectangle(location, size)
        For Each scr In Screen.AllScreens
            Dim x As Rectangle
            ' With taskbar placement allowed and always-on-top set, the whole screen bounds,
            ' including the taskbar, count as visible; otherwise only the working area counts.
            If MouseEyesManager.Instance.AllowedOnTaskbar And MouseEyesManager.Instance.AlwaysOnTop Then
                x = Rectangle.Intersect(scr.Bounds, formRec)
            Else
                x = Rectangle.Intersect(scr.WorkingArea, formRec)
            End If
            ' The overlap must cover at least half the form's area, using integer division.
            ' Example: a 200x100 form needs an overlap of 10000 pixels or more, such as 100x100.
            If x.Width * x.Height >= formRec.Width * formRec.Height \ 2 Then Return True
        Next
        Return False
    End Function


    Public Overridable Sub ApplyProfile(profile As EyeProfileStructure)
    End Sub 
    Protected Overridable Sub UpdateMouseTracking(mousePosition As Point)
    End Sub
    Public Overridable Sub MarkUnsavedChanges()
    End Sub

#Region "Disposal helpers"

    ''' Safely dispose of a DrawableControlAbstract and suppress transient exceptions
    Protected Sub DisposeDrawable(d As DrawableControlAbstract)
        If d Is Nothing Then Return
        Try
            d.Dispose()
        Catch
            ' Ignore disposal errors
        End Try
    End Sub

    ''' Dispose all registered drawables and clear the collection
    Protected Sub DisposeAndClearDrawables()
        For Each d In m_drawableControls
            DisposeDrawable(d)
        Next
        ' The list is cleared after disposal, so later hit tests and the DrawableControls view
        ' never return a disposed item.
        m_drawableControls.Clear()
    End Sub

#End Region

#Region "Hit-testing (topmost wins)"

    ' Use pixel hit-test first; fall back to rect hit-test
    Protected Function HitTopmostDrawable(formPoint As Point) As DrawableControlAbstract
        ' Returns Nothing when no item matches. A pixel test that throws is treated like a miss,
        ' so that item is then judged by its rectangle test alone.
        Return m_drawableControls _
        .OrderByDescending(Function(c) c.ZOrder) _
        .FirstOrDefault(Function(c)
                            Try
                                If c.HitTestPixel(formPoint) Then Return True
                            Catch
                                ' Ignore hit-test errors
                            End Try
                            Return c.HitTest(formPoint)
                        End Function)
    End Function

    ''' Convert a form-space point to the drawable's local space
    Protected Shared Function ToDrawablePoint(formPoint As Point, target As DrawableControlAbstract) As Point
        ' Example: form point (150, 80) with a drawable at (100, 50) gives local point (50, 30).
        Return New Point(formPoint.X - target.Position.X, formPoint.Y - target.Position.Y)
    End Function

#End Region

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' When the close is already cancelled on entry, the drawables are kept and only the base
        ' handler runs.
        If e IsNot Nothing AndAlso e.Cancel Then
            MyBase.OnFormClosing(e)
            Return
        End If
        ' Finally ensures the base closing logic still runs if disposal throws.
        Try
            DisposeAndClearDrawables()
        Finally
            MyBase.OnFormClosing(e)
        End Try
    End Sub


    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' The topmost drawable under the cursor gets the event first, in its own coordinates, and
        ' the base handler runs afterwards in every case.
        If Not AllowControlDragging Then
            MyBase.OnMouseMove(e)
            Return
        End If
        Dim p As Point = e.Location ' form space
        Dim target = HitTopmostDrawable(p)
        If target IsNot Nothing Then
            Dim local = ToDrawablePoint(p, target)
            ' A new event is built so the drawable gets local coordinates while the button, click
            ' count and wheel delta stay the same.
            target.OnMouseMove(New MouseEventArgs(e.Button, e.Clicks, local.X, local.Y, e.Delta))
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Uses the same routing as OnMouseMove, for a button press.
        If Not AllowControlDragging Then
            MyBase.OnMouseDown(e)
            Return
        End If
        Dim p As Point = e.Location
        Dim target = HitTopmostDrawable(p)
        If target IsNot Nothing Then
            Dim local = ToDrawablePoint(p, target)
            target.OnMouseDown(New MouseEventArgs(e.Button, e.Clicks, local.X, local.Y, e.Delta))
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Uses the same routing as OnMouseMove, for a button release.
        If Not AllowControlDragging Then
            MyBase.OnMouseUp(e)
            Return
        End If
        Dim p As Point = e.Location
        Dim target = HitTopmostDrawable(p)
        If target IsNot Nothing Then
            Dim local = ToDrawablePoint(p, target)
            target.OnMouseUp(New MouseEventArgs(e.Button, e.Clicks, local.X, local.Y, e.Delta))
        End If
        MyBase.OnMouseUp(e)
    End Sub

    ' Use DPI-based auto-scaling
    Protected Overrides Sub OnCreateControl()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        MyBase.OnCreateControl()
    End Sub
     
    ' Do not override Font; the form's Font property is used.
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
    End Sub

    ' Provide access to the list of drawable controls
    Public ReadOnly Property DrawableControls As IReadOnlyList(Of DrawableControlAbstract)
        Get
            ' The live list is exposed through a read-only interface, so callers see later
            ' additions and the clear on close.
            Return m_drawableControls
        End Get
    End Property

End Class
