Option Strict On
Option Explicit On

''' <summary>
''' Elliptical eye whose pupil follows the pointer. Update stores pupilCenter and Draw only reads
''' it, so the pupil moves only when Update runs before Draw.
''' </summary>
Public Class EyeDrawable
    Inherits DrawableControlAbstract

    Private pupilCenter As Point
    Private isDragging As Boolean = False
    Private dragOffset As Point
    Private _EyeImagePath As String
    Private _EyeImageScale As Double = EyeConstants.DEFAULT_EYE_IMAGE_SCALE
    Private _DrawBorder As Boolean = True
    Private _eyeImage As Image
    Private _PupilSizeFactor As Double = EyeConstants.DEFAULT_PUPIL_SIZE_FACTOR

    Public Property EyeImagePath As String
        Get
            Return _EyeImagePath
        End Get
        Set(value As String)
            _EyeImagePath = value
        End Set
    End Property
    Public Property EyeImageScale As Double
        Get
            Return _EyeImageScale
        End Get
        Set(value As Double)
            _EyeImageScale = value
        End Set
    End Property
    Public Property DrawBorder As Boolean
        Get
            Return _DrawBorder
        End Get
        Set(value As Boolean)
            _DrawBorder = value
        End Set
    End Property
    Public Property PupilSizeFactor As Double
        Get
            Return _PupilSizeFactor
        End Get
        Set(value As Double)
            _PupilSizeFactor = value
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Eye"
        End Get
    End Property

    Public Overrides ReadOnly Property DescriptionLong As String
        Get
            Return "An eye that can be stretched in width (ellipse) while height controls scale. The pupil stays constrained inside the ellipse."
        End Get
    End Property

    Public Overrides Property Anchor As Point
        Get
            Return Point.Empty
        End Get
        Set(value As Point)
            ' No-op for eye - anchoring not supported
        End Set
    End Property

    ''' <summary>
    ''' Unlike the PupilSizeFactor setter, this normalizes, so a value outside 0.001 to 0.9 becomes
    ''' 0.25.
    ''' </summary>
    Public Sub SetPupilSize(value As Double)
        ' Delegate to constants normalizer for consistency
        PupilSizeFactor = EyeConstants.NormalizePupilSize(value)
    End Sub


    Public Overrides Sub Update()
        If ParentForm Is Nothing Then
            Return
        End If
        ' Converts to parent-form client coordinates, the same space as Position and Size.
        Dim globalMousePos = ParentForm.PointToClient(ParentForm.GlobalMousePosition)

        ' Center and axes of the ellipse (use half dimensions of the overall rect)
        Dim a = Math.Max(1.0, CDbl(Me.Size.Width) / 2.0)    ' horizontal radius
        ' Both radii are at least 1, so the ellipse equation below never divides by zero, even for
        ' a zero-size control.
        Dim b = Math.Max(1.0, CDbl(Me.Size.Height) / 2.0)   ' vertical radius
        Dim ctrX = CDbl(Me.Position.X) + a
        Dim ctrY = CDbl(Me.Position.Y) + b

        ' Vector from ellipse center to mouse
        Dim vx = CDbl(globalMousePos.X) - ctrX
        Dim vy = CDbl(globalMousePos.Y) - ctrY
        Dim dist = Math.Sqrt(vx * vx + vy * vy)

        ' With the pointer on the center there is no direction, and the division by dist below
        ' would blow up.
        If dist < 0.00001 Then
            pupilCenter = New Point(CInt(ctrX), CInt(ctrY))
            Return
        End If

        ' Pupil radius and a small padding so pupil doesn't touch border (px)
        ' Base the pupil radius on the drawable's vertical radius so X stretching doesn't enlarge the pupil.
        Dim pupilRadius As Double = Math.Max(1.0, b * Me.PupilSizeFactor)
        ' Compute padding based on height (b) so aspect-stretching doesn't affect the pupil.
        Dim padding As Double = b * 0.1
        ' Padding is 10% of the vertical radius, capped at 4 px: b = 30 gives 3, and b = 100 gives
        ' 4.
        padding = Math.Max(0.0, Math.Min(padding, 4.0))

        ' Ensure padding doesn't push pupil outside the vertical radius
        Dim maxPadForHeight As Double = Math.Max(0.0, b - 1.0)
        ' Keeps pupil plus padding within b - 1. If the pupil alone is larger, padding drops to 0
        ' and the pupil can still touch the border.
        If pupilRadius + padding > maxPadForHeight Then
            padding = Math.Max(0.0, maxPadForHeight - pupilRadius)
        End If

        ' Evaluate the ellipse equation for the mouse vector (equals 1 on the ellipse boundary)
        ' to clamp correctly for non-uniform ellipses.
        Dim ellipseValue As Double = vx * vx / (a * a) + vy * vy / (b * b)

        ' distance limit t along the vector such that pupil center is allowed
        Dim tRaw = (1.0 / Math.Sqrt(Math.Max(ellipseValue, 0.000001)) * dist - (pupilRadius + padding)) / dist
        ' 1/sqrt(ellipseValue) scales the mouse vector to the ellipse boundary. Subtracting pupil
        ' radius plus padding pulls it inward, and dividing by dist turns that into a fraction of
        ' the vector. Clamping to 0..1 keeps the pupil on the pointer when it is closer and never
        ' past the center. Example: a = b = 50, pointer 100 px right, radius 12.5, padding 4: (50
        ' - 16.5) / 100 = 0.335, so the pupil sits 33.5 px right of center.
        Dim t = Math.Max(0.0, Math.Min(1.0, tRaw))

        ' Final pupil center in screen coords (pupil stays circular, centered inside ellipse)
        Dim relX = CDbl(ctrX) + t * vx
        Dim relY = CDbl(ctrY) + t * vy

        pupilCenter = New Point(CInt(relX), CInt(relY))
    End Sub

    ''' <summary>
    ''' With an eye image, the whole image is shifted by the pupil offset and clipped to the
    ''' ellipse, so it acts as the pupil. PupilSizeFactor then only limits how far it travels.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, showDots As Boolean)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver

        ' Draw image clipped to the ellipse (if set)
        If _eyeImage IsNot Nothing Then
            ' Use the drawable's size (Width/Height = scale) for the image clip -
            ' the pupil remains constrained by vertical radius so stretching the
            ' ellipse in X won't enlarge the pupil.
            Dim r As New RectangleF(CSng(Me.Position.X), CSng(Me.Position.Y), CSng(Me.Size.Width), CSng(Me.Size.Height))
            Dim ctrX = r.Left + (r.Width / 2.0)
            Dim ctrY = r.Top + (r.Height / 2.0)
            ' Compute pupil offset from the pupil center calculated in Update so the image
            ' follows the movement path even after stretching (aspect scaling).
            Dim mouseDx = CDbl(pupilCenter.X) - ctrX
            Dim mouseDy = CDbl(pupilCenter.Y) - ctrY
            Dim pupilOffsetX = mouseDx
            Dim pupilOffsetY = mouseDy

            Dim eyeX = ctrX
            Dim eyeY = ctrY

            ' Apply independent scale producing width and height; aspect stretched when width != height
            Dim imgWidth = Me.Size.Width * Me.EyeImageScale
            Dim imgHeight = Me.Size.Height * Me.EyeImageScale

            ' The image is centered on the pupil point. At scale 1 a 100x60 eye gets a 100x60
            ' image moved by the pupil offset.
            Dim imgX = eyeX + pupilOffsetX - imgWidth / 2
            Dim imgY = eyeY + pupilOffsetY - imgHeight / 2

            Dim gp As New Drawing2D.GraphicsPath()
            gp.AddEllipse(r)
            g.SetClip(gp)
            g.DrawImage(_eyeImage, CSng(imgX), CSng(imgY), CSng(imgWidth), CSng(imgHeight))
            g.ResetClip()
        Else
            ' Draw white eye (ellipse)
            Dim eyeBounds = New Rectangle(Me.Position.X, Me.Position.Y, Me.Size.Width, Me.Size.Height)
            g.FillEllipse(Brushes.White, eyeBounds)

            ' Draw black pupil (circle), sized relative to ellipse's half-height (b)
            Dim b = Math.Max(1.0, CDbl(Me.Size.Height) / 2.0)
            Dim pupilRadius As Double = Math.Max(1.0, b * Me.PupilSizeFactor)
            ' At least 2 px across, so the pupil stays visible on very small eyes.
            Dim pupilDiameter As Double = Math.Max(pupilRadius * 2.0, 2.0)
            Dim pupilX As Single = CSng(pupilCenter.X - pupilDiameter / 2)
            Dim pupilY As Single = CSng(pupilCenter.Y - pupilDiameter / 2)
            g.FillEllipse(Brushes.Black, pupilX, pupilY, CSng(pupilDiameter), CSng(pupilDiameter))
        End If

        ' Draw optional border (outline)
        If Me.DrawBorder Then
            ' Drawn after the fill or image, so the outline sits on top.
            g.DrawEllipse(Pens.Black, CSng(Me.Position.X), CSng(Me.Position.Y), CSng(Me.Size.Width), CSng(Me.Size.Height))
        End If

        If showDots Then
            ' Draw anchor point (magenta dot) - draw at center for visual feedback
            g.FillEllipse(Brushes.Magenta, CInt(Me.Position.X + Me.Size.Width / 2 - 3), CInt(Me.Position.Y + Me.Size.Height / 2 - 3), 6, 6)
        End If
    End Sub

    ''' <summary>
    ''' dragOffset keeps the grab point under the cursor, so the eye does not jump to the pointer
    ''' when a drag starts.
    ''' </summary>
    Public Overrides Sub OnMouseDown(e As MouseEventArgs)
        If ParentForm Is Nothing OrElse ParentForm.AllowControlDragging Then
            If e.Button = MouseButtons.Left Then
                isDragging = True
                dragOffset = New Point(e.X - Me.Position.X, e.Y - Me.Position.Y)
            End If
        End If
    End Sub

    Public Overrides Sub OnMouseMove(e As MouseEventArgs)
        If ParentForm Is Nothing OrElse ParentForm.AllowControlDragging Then
            If isDragging Then
                Me.Position = New Point(e.X - dragOffset.X, e.Y - dragOffset.Y)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag even when dragging is disabled, so isDragging cannot stay set.
    ''' </summary>
    Public Overrides Sub OnMouseUp(e As MouseEventArgs)
        isDragging = False
    End Sub

    ''' <summary>
    ''' Paths are tried in this order: SourceImagePath, then ctrlDef.ImagePath (or
    ''' ctrlDef.SourceImagePath when that file is missing), then ImagePath. The old image is
    ''' disposed first, so a missing file or failed load leaves no image.
    ''' </summary>
    Public Overrides Sub LoadImage(Optional ctrlDef As ControlDefinition = Nothing)
        ' Load appearance from the actual ctrlDef parameter
        If ctrlDef IsNot Nothing Then
            Me.PupilSizeFactor = ctrlDef.PupilSize.GetValueOrDefault(0.25)
            Me.EyeImageScale = ctrlDef.EyeImageScale.GetValueOrDefault(1.0)
            Me.DrawBorder = ctrlDef.DrawBorder
        End If

        ' Dispose previous image
        If Me._eyeImage IsNot Nothing Then
            Me._eyeImage.Dispose()
            Me._eyeImage = Nothing
        End If

        ' Try SourceImagePath first (full path set during editor loading), then ctrlDef.ImagePath, then ImagePath
        Dim resolvedPath As String = Nothing
        If Not String.IsNullOrWhiteSpace(Me.SourceImagePath) Then
            resolvedPath = Me.SourceImagePath
        ElseIf ctrlDef IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ctrlDef.ImagePath) Then
            resolvedPath = ctrlDef.ImagePath
            ' If ctrlDef.ImagePath is relative and file doesn't exist at that path, try ctrlDef.SourceImagePath (full path fallback)
            If Not IO.File.Exists(resolvedPath) AndAlso Not String.IsNullOrWhiteSpace(ctrlDef.SourceImagePath) Then
                resolvedPath = ctrlDef.SourceImagePath
            End If
        ElseIf Not String.IsNullOrWhiteSpace(Me.ImagePath) Then
            resolvedPath = Me.ImagePath
        End If

        ' Load image if resolved path exists
        If String.IsNullOrWhiteSpace(resolvedPath) OrElse Not IO.File.Exists(resolvedPath) Then
            Me._eyeImage = Nothing
            Return
        End If

        Try
            ' An Image from FromStream needs its stream for its whole life. Cloning it lets the
            ' stream close and the file stay unlocked.
            Using fs As New IO.FileStream(resolvedPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Using img As Image = Image.FromStream(fs)
                    Me._eyeImage = CType(img.Clone(), Image)
                End Using
            End Using

            ' Store the file name and the full path
            Me.ImagePath = IO.Path.GetFileName(resolvedPath)
            ' Only runs after a successful load. On failure both paths keep their earlier values.
            Me.SourceImagePath = resolvedPath
        Catch
            If Me._eyeImage IsNot Nothing Then
                Me._eyeImage.Dispose()
                Me._eyeImage = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores a clone, so the caller keeps ownership of img and may dispose it.
    ''' </summary>
    Public Overrides Sub SetImageFromMemory(img As Image)
        If Me._eyeImage IsNot Nothing Then Me._eyeImage.Dispose()
        Me._eyeImage = CType(img.Clone(), Image)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Me._eyeImage IsNot Nothing Then
            Me._eyeImage.Dispose()
            Me._eyeImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
