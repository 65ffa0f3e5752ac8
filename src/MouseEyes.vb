Option Explicit On

#Region "CLASS: SettingsResult"

Public Class SettingsResult

    Public Property NewHeight As Integer
    Public Property PointerRefreshRate As Integer
    Public Property TopMostRefreshRate As Integer

    Public Property AlwaysOnTop As Boolean
    Public Property AllowOnTaskbar As Boolean

    Public Property ShowBorder As Boolean
    Public Property ShowDots As Boolean
    Public Property ShowSplashAtStartup As Boolean

    Public Property RunAtWindowsStartup As Boolean

End Class

#End Region

#Region "CLASS: SmartGraphicDrawable"

Public Class SmartGraphicDrawable
    Inherits DrawableControlAbstract

    Public Property IsPointer As Boolean = False
    Public Overrides Property Anchor As Point = New Point(0, 0)
    Public Property MousePosition As Point = New Point(0, 0)
    Public Overrides Property ImagePath As String
    Public Overrides Property SourceImagePath As String
    Private loadedImage As Image
    Public Overrides Property MaintainAspectRatio As Boolean = True
    Public Property DisplayMode As SmartGraphicDisplayMode = SmartGraphicDisplayMode.Always
    Public Overrides ReadOnly Property NaturalImagePixelSize As Size
    Public Overrides Property IsTrackingMouse As Boolean = True

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Smart Graphic / Pointer"
        End Get
    End Property

    Public Overrides ReadOnly Property DescriptionLong As String
        Get
            Return "A graphic that can act as a pointer or a static image, with flexible display rules."
        End Get
    End Property

    Public ReadOnly Property HasImageToSave As Boolean
        Get
            Return Not String.IsNullOrEmpty(ImagePath) AndAlso loadedImage IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' With no paths set this clears everything, so a new instance starts with no image and draws a
    ''' placeholder.
    ''' </summary>
    Public Sub New()
        ' Initialize defaults
        LoadImage(Nothing)
    End Sub

#Region "LoadImage"

    Public Overrides Sub LoadImage(Optional ctrlDef As ControlDefinition = Nothing)

        ' The previous image is disposed first, so every return below leaves either the new image
        ' or none.
        If loadedImage IsNot Nothing Then
            loadedImage.Dispose()
            loadedImage = Nothing
        End If

        ' Determine path to use (priority: SourceImagePath -> ControlDefinition.ImagePath -> SmartGraphicDrawable.ImagePath)
        Dim pathToUse As String = Nothing

        If Not String.IsNullOrEmpty(Me.SourceImagePath) Then
            pathToUse = Me.SourceImagePath
        ElseIf ctrlDef IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ctrlDef.ImagePath) Then
            pathToUse = ctrlDef.ImagePath
            ' A missing ImagePath file falls back to the definition's SourceImagePath before
            ' giving up.
            If Not IO.File.Exists(pathToUse) AndAlso Not String.IsNullOrEmpty(ctrlDef.SourceImagePath) Then
                pathToUse = ctrlDef.SourceImagePath
            End If
        ElseIf Not String.IsNullOrWhiteSpace(Me.ImagePath) Then
            pathToUse = Me.ImagePath
        End If

        ' If no valid path, do not load image
        If String.IsNullOrWhiteSpace(pathToUse) OrElse Not IO.File.Exists(pathToUse) Then
            ' Clearing both paths makes HasImageToSave false, and the previous image was already
            ' disposed, so the placeholder graphic is drawn.
            Me.ImagePath = Nothing
            Me.SourceImagePath = Nothing
            _NaturalImagePixelSize = Size.Empty
            Return
        End If

        ' Attempt to load the image
        Try
            Using fs As New IO.FileStream(pathToUse, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Using sourceImage As Image = Image.FromStream(fs)
                    ' Clone so the image no longer depends on the stream, which closes at the end
                    ' of the Using; the file is not held open or locked after loading.
                    loadedImage = CType(sourceImage.Clone(), Image)
                End Using
            End Using

            ' Determine desired image size: priority -> ControlDefinition.Size -> SmartGraphicDrawable.Size
            Dim desiredSize As Size = Size.Empty
            ' A size is used only when both dimensions are positive; a zero in either means "use
            ' the image's own size".
            If ctrlDef IsNot Nothing AndAlso ctrlDef.Size.Width > 0 AndAlso ctrlDef.Size.Height > 0 Then
                desiredSize = ctrlDef.Size
            ElseIf Me.Size.Width > 0 AndAlso Me.Size.Height > 0 Then
                desiredSize = Me.Size
            End If

            ' If a desired size is defined, resize the loaded image (rescale or crop)
            If desiredSize <> Size.Empty AndAlso loadedImage IsNot Nothing Then

                ' Check if resizing is needed
                If loadedImage.Width <> desiredSize.Width OrElse loadedImage.Height <> desiredSize.Height Then

                    ' Create a new bitmap with the desired size
                    Dim resizedImage As New Bitmap(desiredSize.Width, desiredSize.Height)

                    ' Draw the original image onto the resized bitmap (cropping not needed)
                    Using g As Graphics = Graphics.FromImage(resizedImage)

                        ' Set InterpolationMode to HighQualityBicubic to maintain quality during scaling
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                        ' Draw the loaded image onto the resized bitmap
                        g.DrawImage(loadedImage, 0, 0, desiredSize.Width, desiredSize.Height)

                    End Using

                    ' Dispose of the original loaded image and use the resized image going forward
                    loadedImage.Dispose()
                    ' The resize is baked into the bitmap, so the natural size becomes the desired
                    ' size. For example, a 256x256 file loaded with ctrlDef.Size 64x64 gives
                    ' NaturalImagePixelSize 64x64, not 256x256.
                    loadedImage = resizedImage

                End If

            End If

            ' Set the natural image size if possible
            _NaturalImagePixelSize = If(loadedImage IsNot Nothing, loadedImage.Size, Size.Empty)

            ' If image is null or empty set, set the specified size to the control definition (if set)
            If ctrlDef IsNot Nothing AndAlso (ctrlDef.Size.Width = 0 OrElse ctrlDef.Size.Height = 0) Then
                ' Only reached when no resize was requested from ctrlDef, so this writes the
                ' file's pixel size back into the definition.
                ctrlDef.Size = _NaturalImagePixelSize
            End If

            ' If Size width or height is 0 (unspecified) then set it to the natural size of the image
            If Me.Size.Width = 0 OrElse Me.Size.Height = 0 Then
                If Not _NaturalImagePixelSize.IsEmpty Then
                    Me.Size = _NaturalImagePixelSize
                End If
            End If

            ' Set image path properties
            Me.ImagePath = IO.Path.GetFileName(pathToUse)
            Me.SourceImagePath = pathToUse

        Catch ex As Exception
            ' On failure the image and natural size are cleared, but ImagePath and SourceImagePath
            ' keep whatever they held before.
            If loadedImage IsNot Nothing Then
                loadedImage.Dispose()
                loadedImage = Nothing
            End If
            _NaturalImagePixelSize = Size.Empty
            Trace.WriteLine($"[ME] Failed to load smart graphic image: {pathToUse} - {ex.Message}")
        End Try

        ' The anchor is applied even when loading failed.
        If ctrlDef IsNot Nothing Then
            ' Set anchor point from control definition
            Me.Anchor = ctrlDef.Anchor
        End If

    End Sub

#End Region

#Region "SaveImageToFile"

    Function SaveImageToFile(destinationPath As String) As Boolean

        If loadedImage Is Nothing Then Return False
        Try
            ' Always written as PNG whatever the file extension. Errors are logged and reported as
            ' False.
            loadedImage.Save(destinationPath, System.Drawing.Imaging.ImageFormat.Png)
            Return True
        Catch ex As Exception
            Trace.WriteLine($"[ME] Failed to save image: {ex.Message}")
            Return False
        End Try

    End Function


#End Region

#Region "Set Image From Memory"

    Public Overrides Sub SetImageFromMemory(img As Image)
        If loadedImage IsNot Nothing Then loadedImage.Dispose()
        ' Cloned so the caller keeps ownership of img. The paths are not touched, so
        ' HasImageToSave still depends on ImagePath.
        loadedImage = CType(img.Clone(), Image)
        _NaturalImagePixelSize = loadedImage.Size
    End Sub

#End Region

    Public Overrides Sub Update()
        If ParentForm IsNot Nothing Then
            ' MousePosition is in client coordinates of the parent form. Without a parent it keeps
            ' its last value.
            MousePosition = ParentForm.PointToClient(ParentForm.GlobalMousePosition)
        End If
    End Sub

#Region "Draw Control"

    Public Overrides Sub Draw(g As Graphics, showDots As Boolean)

        If Not ShouldDisplay() Then Exit Sub

        ' High quality rendering settings
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' SourceOver blends with alpha, so transparent image areas let the background show.
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        If IsPointer Then
            ' Pointer mode
            If loadedImage Is Nothing Then
                DrawDefaultPointer(g, showDots)
            Else
                DrawPointerImage(g, showDots)
            End If
            Return
        End If

        ' Static image mode
        If loadedImage Is Nothing Then
            DrawDefaultWhiteStar(g)
            Return
        End If

        Dim destRect As Rectangle
        If MaintainAspectRatio Then
            ' VB "/" is floating division, so small images scale up too. For example, a 200x100
            ' image in a 50x50 Size gives scale 0.25 and a 50x25 rectangle anchored at Position,
            ' not centred.
            Dim scale As Double = Math.Min(Size.Width / loadedImage.Width, Size.Height / loadedImage.Height)
            Dim w As Integer = CInt(loadedImage.Width * scale)
            Dim h As Integer = CInt(loadedImage.Height * scale)
            destRect = New Rectangle(Position.X, Position.Y, w, h)
        Else
            destRect = New Rectangle(Position, Size)
        End If

        g.DrawImage(loadedImage, destRect, 0, 0, loadedImage.Width, loadedImage.Height, GraphicsUnit.Pixel)

    End Sub

    Private Sub DrawPointerImage(g As Graphics, showDots As Boolean)

        ' Use natural pixel size for proper clipping
        Dim naturalW As Integer = If(_NaturalImagePixelSize.Width > 0, _NaturalImagePixelSize.Width, loadedImage.Width)
        ' Use natural pixel size for proper clipping
        Dim naturalH As Integer = If(_NaturalImagePixelSize.Height > 0, _NaturalImagePixelSize.Height, loadedImage.Height)

        ' Compute scale based on control Size vs. natural pixel size
        Dim scaleX As Single = CSng(Size.Width / Math.Max(1, naturalW))
        Dim scaleY As Single = CSng(Size.Height / Math.Max(1, naturalH))

        ' Compute control-space anchor (fraction of Size)
        Dim anchorCtrlX As Single = CSng(Position.X + Anchor.X * scaleX)
        Dim anchorCtrlY As Single = CSng(Position.Y + Anchor.Y * scaleY)

        ' Compute angle in radians from anchor to mouse pointer
        Dim degrees As Single

        If Me.IsTrackingMouse Then
            ' Atan2 returns radians, which RotatePointInPlace expects. At angle 0 the image is
            ' drawn unrotated, so artwork must point to the right (+X) to aim at the mouse.
            degrees = CSng(Math.Atan2(MousePosition.Y - anchorCtrlY, (MousePosition.X - anchorCtrlX)))
        Else
            degrees = 0
        End If

        ' Handle images that might not exactly be square with a fixed size stroke
        Dim Size1 As Integer = Math.Max(1, Math.Min(Me.Size.Width, 10000))
        Dim Size2 As Integer = Math.Max(1, Math.Min(Me.Size.Height, 10000))

        ' Project the image on screen correctly - Define three corners of a rectangle: top-left, top-right, bottom-left
        Dim tl As New PointF(Position.X, Position.Y)                    ' Top left
        Dim tr As New PointF(Position.X + Size1, Position.Y)            ' Top right
        Dim bl As New PointF(Position.X, Position.Y + Size2)            ' Bottom Left

        ' Rotate these points so the image points at the mouse
        RotatePointInPlace(tl, New PointF(anchorCtrlX, anchorCtrlY), degrees)
        RotatePointInPlace(tr, New PointF(anchorCtrlX, anchorCtrlY), degrees)
        RotatePointInPlace(bl, New PointF(anchorCtrlX, anchorCtrlY), degrees)

        ' Draw the image mapped into these three points
        Dim srcRect As New RectangleF(0, 0, loadedImage.Width, loadedImage.Height)
        ' With three destination points GDI+ maps the source to a parallelogram (top-left,
        ' top-right, bottom-left), so rotating all three about the anchor rotates the whole image.
        g.DrawImage(loadedImage, New PointF() {tl, tr, bl}, srcRect, GraphicsUnit.Pixel)

        If showDots Then
            Dim dotSize As Integer = 6
            ' Magenta dot marks the rotation anchor.
            g.FillEllipse(Brushes.Magenta, CInt(anchorCtrlX) - dotSize \ 2, CInt(anchorCtrlY) - dotSize \ 2, dotSize, dotSize)
        End If

    End Sub

    Private Sub DrawDefaultPointer(g As Graphics, showDots As Boolean)

        ' Use Position/Size as the canvas; anchor at center
        Dim cx As Single = Position.X + Size.Width / 2.0F
        Dim cy As Single = Position.Y + Size.Height / 2.0F

        ' Angle to mouse
        Dim theta As Double = Math.Atan2(MousePosition.Y - cy, MousePosition.X - cx)

        ' Compute stroke and geometry
        Dim whiteW As Single, blackW As Single
        ComputeStroke(whiteW, blackW)
        Dim halfLen As Single, headLen As Single, headAng As Single
        ComputeGeometry(halfLen, headLen, headAng)

        ' Centerline segment (no arrowheads on the shaft)
        Dim cosT As Single = CSng(Math.Cos(theta))
        Dim sinT As Single = CSng(Math.Sin(theta))
        Dim ax As Single = cx - cosT * halfLen, ay As Single = cy - sinT * halfLen
        Dim bx As Single = cx + cosT * halfLen, by As Single = cy + sinT * halfLen

        ' Arrowhead points at B
        Dim c1 As Single = CSng(Math.Cos(theta - headAng)), s1 As Single = CSng(Math.Sin(theta - headAng))
        Dim c2 As Single = CSng(Math.Cos(theta + headAng)), s2 As Single = CSng(Math.Sin(theta + headAng))
        ' Both barbs run back from tip B at ±25° from the shaft, so the head points at the mouse.
        Dim h1x As Single = bx - c1 * headLen, h1y As Single = by - s1 * headLen
        Dim h2x As Single = bx - c2 * headLen, h2y As Single = by - s2 * headLen

        ' Draw pointer:
        ' 1) white centerline and arrowhead (bottom)
        ' 2) black centerline and arrowhead (top)
        Using pW As New Pen(Color.White, whiteW), pK As New Pen(Color.Black, blackW)

            ' Shared style
            pW.LineJoin = Drawing2D.LineJoin.Round : pW.StartCap = Drawing2D.LineCap.Round : pW.EndCap = Drawing2D.LineCap.Round
            pK.LineJoin = Drawing2D.LineJoin.Round : pK.StartCap = Drawing2D.LineCap.Round : pK.EndCap = Drawing2D.LineCap.Round

            ' Bottom layer (wider, white)
            g.DrawLine(pW, ax, ay, bx, by)
            g.DrawLine(pW, bx, by, h1x, h1y)
            g.DrawLine(pW, bx, by, h2x, h2y)

            ' Top layer (thinner, black)
            g.DrawLine(pK, ax, ay, bx, by)
            g.DrawLine(pK, bx, by, h1x, h1y)
            g.DrawLine(pK, bx, by, h2x, h2y)

        End Using

        If showDots Then
            Dim s As Integer = 6
            g.FillEllipse(Brushes.Magenta, CInt(cx) - s \ 2, CInt(cy) - s \ 2, s, s)
        End If

    End Sub

    Private Sub DrawDefaultWhiteStar(g As Graphics)
        Dim cx As Single = Position.X + Size.Width / 2.0F
        Dim cy As Single = Position.Y + Size.Height / 2.0F
        Dim minDim As Single = Math.Min(Size.Width, Size.Height)
        Dim outerRadius As Single = minDim * 0.45F
        Dim innerRadius As Single = outerRadius * 0.42F

        Dim points(9) As PointF
        For i As Integer = 0 To 9
            Dim angle As Double = Math.PI / 2 + i * Math.PI / 5.0
            ' Even indices are peaks and odd indices are valleys, 36° apart. Starting at pi/2 with
            ' "cy -" puts the first peak straight up, because Y grows downward.
            Dim r As Single = If(i Mod 2 = 0, outerRadius, innerRadius)
            points(i) = New PointF(cx + r * CSng(Math.Cos(angle)), cy - r * CSng(Math.Sin(angle)))
        Next

        Using gp As New Drawing2D.GraphicsPath()
            gp.AddPolygon(points)
            Using fill As New SolidBrush(Color.White)
                g.FillPath(fill, gp)
            End Using
            ' Black outline (4% of the smaller dimension)
            Using pen As New Pen(Color.Black, Math.Max(1.0F, minDim * 0.04F))
                g.DrawPath(pen, gp)
            End Using
        End Using
    End Sub

    Friend Sub ComputeStroke(ByRef whiteW As Single, ByRef blackW As Single)

        ' Handle images that might not exactly be square with a fixed size stroke
        Dim dim1 As Integer = Math.Max(1, Math.Min(Me.Size.Width, Me.Size.Height))

        ' Determine the screen DPI scale factor to adjust control line width
        Dim dpi As Single = 1.0F

        Try

            Using g As Graphics = ParentForm?.CreateGraphics()

                ' The factor is relative to 96 DPI, so 144 DPI gives 1.5. With no parent form, or
                ' if creating graphics fails, the factor stays 1.
                If g IsNot Nothing Then dpi = g.DpiX / 96.0F

            End Using

        Catch

            dpi = 1.0F

        End Try

        ' Keep these consistent for the pointer type across all Controls
        Dim basePxWhite As Single = 4.5F
        Dim perDimWhite As Single = 0.08F
        Dim capWhite As Single = 22.0F

        Dim basePxBlack As Single = 1.0F
        Dim perDimBlack As Single = 0.06F
        Dim capBlack As Single = 14.0F

        ' Calculate required line width - ensures control scales up or down
        ' with image while respecting upper limit.
        Dim whiteWPx As Single = (basePxWhite + dim1 * perDimWhite) * dpi
        ' For example, a 100x100 control at 96 DPI gives white 4.5 + 8 = 12.5 px and black 1 + 6 =
        ' 7 px. White hits its 22 px cap at about dim1 219, and black hits its 14 px cap at about
        ' 217.
        Dim blackWPx As Single = (basePxBlack + dim1 * perDimBlack) * dpi

        If capWhite > 0 Then whiteWPx = Math.Min(whiteWPx, capWhite * dpi)
        If capBlack > 0 Then blackWPx = Math.Min(blackWPx, capBlack * dpi)

        whiteW = Math.Max(1.0F, whiteWPx)
        blackW = Math.Max(1.0F, blackWPx)

    End Sub

    Friend Sub ComputeGeometry(ByRef halfLen As Single, ByRef headLen As Single, ByRef headAng As Single)

        ' Handle images that might not exactly be square with a fixed size stroke
        Dim dim1 As Integer = Math.Max(1, Math.Min(Me.Size.Width, Me.Size.Height))

        Dim tipOffFrac As Single = 0.08F
        Dim headLenFrac As Single = 0.5F
        Dim headAngDeg As Single = 25.0F

        Dim tipOff As Single = dim1 * tipOffFrac
        ' For example, dim1 100 gives tipOff 8, cap 84, halfLen 42, headLen 42. The 8 px and 6 px
        ' minimums keep tiny controls visible; dim1 5 still gives cap 8.
        Dim cap As Single = CSng(Math.Max(8.0F, dim1 - tipOff * 2.0F))

        halfLen = cap / 2.0F
        headLen = CSng(Math.Max(6.0F, cap * headLenFrac))
        headAng = CSng(headAngDeg * Math.PI / 180.0)

    End Sub

    Friend Shared Sub RotatePointInPlace(ByRef p As PointF, c As PointF, a As Single)
        Dim cs As Single = CSng(Math.Cos(a)), sn As Single = CSng(Math.Sin(a))
        Dim dx As Single = p.X - c.X, dy As Single = p.Y - c.Y
        ' This is a standard 2D rotation about c. Because screen Y grows downward, a positive
        ' angle turns clockwise on screen.
        p.X = dx * cs - dy * sn + c.X : p.Y = dx * sn + dy * cs + c.Y
    End Sub

#End Region

    Private Function ShouldDisplay() As Boolean

        Select Case DisplayMode

            Case SmartGraphicDisplayMode.Always

                Return True

            Case SmartGraphicDisplayMode.OnlyWhenMouseOnThisMonitor

                ' Without a parent form there is no mouse position to test, so nothing is shown.
                If ParentForm Is Nothing Then Return False

                If TypeOf ParentForm Is ProfileEditorForm Then

                    ' In the editor the test uses the editor form's bounds rather than a monitor,
                    ' so "this monitor" means the mouse is over the form.
                    Return New Rectangle(ParentForm.Location, ParentForm.Size).Contains(ParentForm.GlobalMousePosition)

                ElseIf TypeOf ParentForm Is MouseEyesForm Then

                    Dim myScreen As Screen

                    myScreen = Screen.FromPoint(ParentForm.GlobalMousePosition)

                    ' Monitors are compared by DeviceName, so the graphic shows only while the
                    ' mouse is on the screen holding the form.
                    Return myScreen.DeviceName = Screen.FromControl(ParentForm).DeviceName

                End If

                ' Any other parent form type never displays in this mode.
                Return False

            Case SmartGraphicDisplayMode.OnlyWhenMouseOnOtherMonitor

                If ParentForm Is Nothing Then Return False

                If TypeOf ParentForm Is ProfileEditorForm Then

                    ' Editor form should always display
                    If ParentForm.ShowOMonitorImage Then Return True

                    ' Other form should display if mouse not on monitor occupied by the editor form
                    Return Not New Rectangle(ParentForm.Location, ParentForm.Size).Contains(ParentForm.GlobalMousePosition)

                ElseIf TypeOf ParentForm Is MouseEyesForm Then

                    Return Screen.FromPoint(ParentForm.GlobalMousePosition).DeviceName <> Screen.FromControl(ParentForm).DeviceName

                End If

                Return False

        End Select

        ' Reached only for a DisplayMode value not listed above, which displays.
        Return True

    End Function


    ''' <summary>
    ''' Hit-testing only on visible pixels.
    ''' </summary>
    Public Overrides Function HitTestPixel(p As Point) As Boolean

        ' If the caller uses automated image loading by resizing 
        ' with ImagePath and/or SourceImagePath properties then
        ' if an image cannot be loaded for the relevant path then
        ' the image will be null. Therefore even if these
        ' properties are set to an image path we must check for 
        ' a null image.

        If loadedImage Is Nothing Then

            ' Test visuals when image is null

            If Me.IsPointer Then

                ' If no image then simple hit test between pointer position and the control bounds
                Return New Rectangle(Position, Size).Contains(p)

            Else

                ' If no image then simple hit test between pointer position and default star graphic

                ' Compute star shape centered in control

                ' Center of parent container where star is always drawn
                Dim cx As Single = Position.X + Size.Width / 2.0F
                ' This star geometry must match DrawDefaultWhiteStar exactly, or clicks will miss
                ' the drawn star.
                Dim cy As Single = Position.Y + Size.Height / 2.0F

                ' Radius of star peaks (outside radius of star)
                Dim outerR As Single = Math.Min(Size.Width, Size.Height) * 0.45F
                ' Radius of star valleys (inside radius of star)
                Dim innerR As Single = outerR * 0.42F
                ' Generate array of star points.
                ' Half pi rotates the star peak up.
                Dim pts(9) As PointF

                For i As Integer = 0 To 9

                    Dim angle As Double = Math.PI / 2 + i * Math.PI / 5.0
                    Dim r As Single = If(i Mod 2 = 0, outerR, innerR)

                    pts(i) = New PointF(cx + r * CSng(Math.Cos(angle)), cy - r * CSng(Math.Sin(angle)))

                Next

                ' Hit test whether point is in the star outline
                Using pth As New Drawing2D.GraphicsPath()

                    pth.AddPolygon(pts)

                    Using reg As New Region(pth)

                        Return reg.IsVisible(p)

                    End Using

                End Using

            End If

        Else

            ' Loaded Image in Image Buffer

            ' Hit-test with alpha channel

            ' Point relative to the control position
            Dim relX As Integer = p.X - Position.X
            Dim relY As Integer = p.Y - Position.Y

            ' Scale to full image size (used for color lookup)
            Dim scaleX = CDbl(loadedImage.Width) / Math.Max(1, Size.Width)
            Dim scaleY = CDbl(loadedImage.Height) / Math.Max(1, Size.Height)

            ' Anchor in bitmap pixel space
            Dim ancPx = CSng(Anchor.X)
            Dim ancPy = CSng(Anchor.Y)

            Dim relPt As New PointF(relX, relY)

            ' If this is a pointer, undo its current rotation
            Dim pointerAngle As Single = 0.0F

            If IsPointer AndAlso Me.IsTrackingMouse Then

                ' For the pointer, the anchor is in image space and the mouse is in client space.
                ' Convert anchor to CONTROL space before computing the angle to the mouse.
                Dim anchorCenterX = CSng(Position.X + Anchor.X * (Size.Width / Math.Max(1, loadedImage.Width)))
                Dim anchorCenterY = CSng(Position.Y + Anchor.Y * (Size.Height / Math.Max(1, loadedImage.Height)))
                ' This mirrors the angle computed in DrawPointerImage so that the sample point is
                ' unrotated by the same amount the image was drawn.
                pointerAngle = CSng(Math.Atan2(MousePosition.Y - anchorCenterY, MousePosition.X - anchorCenterX))

                ' Rotate the sample point the opposite way to "undraw" the rotation
                relPt = RotatePoint(relPt, New PointF(Anchor.X, Anchor.Y), -pointerAngle, Me.Size, loadedImage.Size)

            End If

            ' Compute coordinates
            Dim imgX As Integer = CInt(relPt.X * scaleX)
            Dim imgY As Integer = CInt(relPt.Y * scaleY)

            ' Basic bounds check
            If imgX < 0 OrElse imgY < 0 OrElse imgX >= loadedImage.Width OrElse imgY >= loadedImage.Height Then Return False

            ' Return whether pixel is opaque
            Dim imgBmp = CType(loadedImage, Bitmap)

            Dim pxColor As Color = imgBmp.GetPixel(imgX, imgY)

            ' Pixels with alpha 10 or below count as transparent, so faint anti-aliased edges do
            ' not catch clicks.
            Return (pxColor.A > 10)

        End If

    End Function

    ''' <summary>
    ''' Converts control space to image-pixel space, rotates there, and converts back, so non-square
    ''' scaling does not skew the rotation.
    ''' </summary>
    Private Function RotatePoint(pt As PointF, pivot As PointF, angleRad As Single, controlSize As Size, imageSize As Size) As PointF

        ' Compute from control‐space → image‐pixel‐space
        Dim scaleX As Double = CDbl(imageSize.Width) / Math.Max(1, controlSize.Width)
        Dim scaleY As Double = CDbl(imageSize.Height) / Math.Max(1, controlSize.Height)

        Dim ptPx As New PointF(CSng(pt.X * scaleX), CSng(pt.Y * scaleY))
        Dim piPx As New PointF(CSng(pivot.X * scaleX), CSng(pivot.Y * scaleY))

        ' Perform the rotation in that “image‐pixel” space
        Dim cosA As Single = CSng(Math.Cos(angleRad))
        Dim sinA As Single = CSng(Math.Sin(angleRad))

        Dim dx = ptPx.X - piPx.X
        Dim dy = ptPx.Y - piPx.Y

        Dim rx = dx * cosA - dy * sinA + piPx.X
        Dim ry = dx * sinA + dy * cosA + piPx.Y

        ' Convert back into control‐space before returning
        Dim outX As Single = CSng(rx / scaleX)
        Dim outY As Single = CSng(ry / scaleY)

        Return New PointF(outX, outY)

    End Function

#Region "Dispose"

    ''' <summary>
    ''' Manually release the loaded image to avoid GDI+ leaks.
    ''' Safe to call multiple times.
    ''' </summary>
    Public Sub DisposeImage()
        ' The field is set to Nothing after disposal, so repeated calls do nothing.
        If loadedImage IsNot Nothing Then
            loadedImage.Dispose()
            loadedImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Dispose pattern: free GDI+ resources owned by this control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The image is released only on an explicit dispose, not from a finaliser.
        If disposing Then
            If loadedImage IsNot Nothing Then
                loadedImage.Dispose()
                loadedImage = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class

#End Region
