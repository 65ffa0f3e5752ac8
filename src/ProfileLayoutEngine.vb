' Turns a profile's control definitions into drawable objects and computes the form size for a
' given client height. BuildLayout falls back to the built-in "two_eyes" profile when none is
' usable, resolves image files, creates one drawable per recognised control type, then sizes
' everything; Resize reruns only the sizing step on an existing drawable list. Both dispatch on
' the profile Id to the same private sizing routines, which set drawable positions and sizes in
' place and return the form size. BuildLayout also writes normalized values and resolved paths
' back into the profile's control definitions.
Imports System.IO
Imports System.Drawing

''' <summary>
''' Builds, validates, and resizes profile layouts (single source of truth for MouseEyes geometry).
''' </summary>
Public NotInheritable Class ProfileLayoutEngine
    ''' <summary>
    ''' Range BuildLayout clamps the requested client height into: a height of 10 becomes 30 and
    ''' 5000 becomes 3200. Resize does not apply this clamp.
    ''' </summary>
    Public Const MIN_FORM_HEIGHT As Integer = 30
    Public Const MAX_FORM_HEIGHT As Integer = 3200

    ''' <summary>
    ''' A private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function BuildLayout(profile As EyeProfileStructure, currentClientHeight As Integer) As ProfileLayoutResult
        Dim result As New ProfileLayoutResult()
        ' Collects definitions whose image file could not be found, with a reason; such
        ' definitions still become drawables, just without an image.
        result.RejectedControls = New List(Of (Control As ControlDefinition, Reason As String))()
        Dim resolvedProfile = profile
        If resolvedProfile Is Nothing OrElse resolvedProfile.Controls Is Nothing Then
            resolvedProfile = ProfileRegistry.GetProfileById("two_eyes")
            If resolvedProfile Is Nothing Then
                Throw New InvalidOperationException("ProfileLayoutEngine: No valid profile available (missing built-in 'two_eyes').")
            End If
        End If

        ' Remove unsupported control types
        If resolvedProfile.IsCustom AndAlso resolvedProfile.Controls IsNot Nothing Then
            ' For custom profiles, desktop-map and CPU/network gauge controls are removed from the
            ' profile's own list before any drawable is built, so those Case branches below only
            ' run for built-in profiles.
            resolvedProfile.Controls.RemoveAll(Function(c) c.Type = ControlType.DesktopMap OrElse c.Type = ControlType.CpuNetworkGauge)
            ' If nothing is left, the built-in "two_eyes" profile replaces it; when that is
            ' missing too, two 80x80 eyes are placed into the custom profile itself.
            If resolvedProfile.Controls.Count = 0 Then
                Dim fallbackProfile = ProfileRegistry.GetProfileById("two_eyes")
                If fallbackProfile Is Nothing Then
                    resolvedProfile.Controls = New List(Of ControlDefinition) From {
                        New ControlDefinition() With {.ID = "left_eye", .Type = ControlType.Eye, .Position = New Point(10, 10), .Size = New Size(80, 80), .ZOrder = 0},
                        New ControlDefinition() With {.ID = "right_eye", .Type = ControlType.Eye, .Position = New Point(100, 10), .Size = New Size(80, 80), .ZOrder = 1}
                    }
                    ' Form width is height times this factor, so at a height of 100 the form is
                    ' 210 wide.
                    resolvedProfile.ProfileWidthPercentage = 2.1
                Else
                    resolvedProfile = fallbackProfile
                End If
            End If
        End If

        Dim profileDir As String = ""
        If Not String.IsNullOrWhiteSpace(resolvedProfile.Name) Then
            ' Relative image paths are resolved against a folder named after the profile; with no
            ' name, only an already stored SourceImagePath can supply the image.
            profileDir = Path.Combine(ProfileRegistry.GetUserProfilesRoot(), resolvedProfile.Name)
        End If

        Dim drawables As New List(Of DrawableControlAbstract)()

        ' Iterates over a snapshot of the control list.
        For Each def In resolvedProfile.Controls.ToList()
            Dim drawable As DrawableControlAbstract = Nothing
            ' Image lookup order is the profile folder first, then the previously stored
            ' SourceImagePath; if neither file exists, both paths are cleared so the drawable is
            ' built without an image.
            If Not String.IsNullOrEmpty(def.ImagePath) Then
                Dim resolvedPath As String = Nothing
                If Not String.IsNullOrEmpty(profileDir) Then
                    resolvedPath = Path.Combine(profileDir, def.ImagePath)
                End If
                If Not String.IsNullOrEmpty(resolvedPath) AndAlso File.Exists(resolvedPath) Then
                    def.SourceImagePath = resolvedPath
                ElseIf Not String.IsNullOrEmpty(def.SourceImagePath) AndAlso File.Exists(def.SourceImagePath) Then
                    resolvedPath = def.SourceImagePath
                Else
                    result.RejectedControls.Add((def, $"Missing image: {def.ImagePath}"))
                    def.ImagePath = ""
                    def.SourceImagePath = ""
                End If
            End If

            Select Case def.Type
                Case ControlType.Eye
                    Dim eye As New EyeDrawable With {.ImagePath = def.ImagePath, .SourceImagePath = def.SourceImagePath}
                    ' Pupil size and image scale are normalized by EyeConstants and written to
                    ' both the drawable and the definition, so the definition afterwards holds the
                    ' normalized values.
                    Dim pupilNormalized As Double = EyeConstants.NormalizePupilSize(def.PupilSize)
                    eye.PupilSizeFactor = pupilNormalized
                    def.PupilSize = pupilNormalized
                    Dim scaleNormalized As Double = EyeConstants.NormalizeEyeImageScale(def.EyeImageScale)
                    eye.EyeImageScale = scaleNormalized
                    def.EyeImageScale = scaleNormalized
                    eye.LoadImage(def)
                    drawable = eye
                Case ControlType.CpuNetworkGauge
                    ' A refresh interval of zero or below falls back to 1000 ms; a gauge without a
                    ' positive saved width and height takes its preferred size, which is also
                    ' stored in the definition.
                    Dim cpuDrawable As New CpuNetworkGaugeDrawable With {
                        .RefreshMs = If(def.RefreshMs > 0, def.RefreshMs, 1000)
                    }
                    ' Use saved size/auto-size from profile
                    If def.Size.Width <= 0 OrElse def.Size.Height <= 0 Then
                        Dim autoSize = cpuDrawable.GetPreferredSize()
                        cpuDrawable.Size = autoSize
                        def.Size = autoSize
                    End If
                    drawable = cpuDrawable
                Case ControlType.DesktopMap
                    drawable = New DesktopMapDrawable With {.ShowMouseDot = def.ShowMouseDot}
                Case ControlType.SmartGraphic
                    Dim smartControl As New SmartGraphicDrawable With {
                        .DisplayMode = def.SmartDisplayMode,
                        .IsPointer = def.IsPointer,
                        .MaintainAspectRatio = def.MaintainAspectRatio,
                        .Size = def.Size,
                        .ImagePath = def.ImagePath,
                        .SourceImagePath = def.SourceImagePath
                    }
                    smartControl.LoadImage(def)
                    drawable = smartControl
                Case Else
                    ' Unknown types are traced and reported in a modal message box, produce no
                    ' drawable and have their image paths cleared.
                    Trace.WriteLine($"[ME] ProfileLayoutEngine's BuildLayout was called with an unkown ControlType of '{def.Type}' for ID '{def.ID}'")
                    MsgBox($"The profile file has an unkown ControlType of '{def.Type}' for ID '{def.ID}'", Global.Microsoft.VisualBasic.MsgBoxStyle.ApplicationModal, "Profile Format Error")
                    def.ImagePath = ""
                    def.SourceImagePath = ""
            End Select

            ' Identity, stacking order and saved geometry are copied from the definition onto
            ' every created drawable; the sizing step below may then override position and size.
            If drawable IsNot Nothing Then
                drawable.ID = def.ID
                drawable.ZOrder = def.ZOrder
                drawable.Position = def.Position
                drawable.Size = def.Size
                drawables.Add(drawable)
            End If
        Next

        Dim clampedHeight = Math.Max(MIN_FORM_HEIGHT, Math.Min(MAX_FORM_HEIGHT, currentClientHeight))
        ' Default form size: a clamped height of 100 with a width factor of 2.1 gives 210x100.
        Dim formWidth = CInt(Math.Round(clampedHeight * resolvedProfile.ProfileWidthPercentage))
        Dim formSize = New Size(formWidth, clampedHeight)

        ' Built-in ids get dedicated sizing; any other id is rescaled only when it is a custom
        ' profile with ScaleWithForm, otherwise drawables keep their saved geometry and the form
        ' keeps the default size.
        Select Case resolvedProfile.Id
            Case "desktop_map"
                formSize = ResizeDesktopMap(drawables, clampedHeight)
            Case "two_eyes", "single_eye"
                ResizeEyes(drawables, clampedHeight, formSize.Width)
            Case "pointer"
                ResizePointer(drawables, formSize.Width, formSize.Height)
            Case "cpu_network"
                formSize = EnsureCpuGaugeFormFits(drawables, formSize, resolvedProfile)
            Case Else
                If resolvedProfile.IsCustom AndAlso resolvedProfile.ScaleWithForm Then
                    formSize = ResizeCustomProfile(drawables, formSize, resolvedProfile)
                End If
        End Select

        result.UsedProfile = resolvedProfile
        result.Drawables = drawables
        result.FinalFormSize = formSize
        Return result
    End Function

    ''' <summary>
    ''' Reapplies sizing for a new height to drawables built earlier, using the same Id dispatch as
    ''' BuildLayout, without clamping the height.
    ''' </summary>
    Public Shared Function Resize(profile As EyeProfileStructure, newHeight As Integer, currentWidth As Integer, drawables As IList(Of DrawableControlAbstract)) As Size
        Dim newSize = New Size(CInt(Math.Round(newHeight * profile.ProfileWidthPercentage)), newHeight)
        Select Case profile.Id
            Case "desktop_map"
                newSize = ResizeDesktopMap(drawables, newHeight)
            Case "two_eyes", "single_eye"
                ResizeEyes(drawables, newHeight, newSize.Width)
            Case "pointer"
                ResizePointer(drawables, newSize.Width, newSize.Height)
            Case "cpu_network"
                newSize = EnsureCpuGaugeFormFits(drawables, newSize, profile)
            Case Else
                If profile.IsCustom AndAlso profile.ScaleWithForm Then
                    newSize = ResizeCustomProfile(drawables, newSize, profile)
                End If
        End Select
        Return newSize
    End Function

    Private Shared Function ResizeDesktopMap(drawables As IList(Of DrawableControlAbstract), newHeight As Integer) As Size
        Dim desktopMap = drawables.OfType(Of DesktopMapDrawable)().FirstOrDefault()
        If desktopMap Is Nothing Then
            ' Without a desktop map drawable, the form becomes a square of the requested height.
            Return New Size(newHeight, newHeight)
        End If
        Dim virtualBounds = System.Windows.Forms.SystemInformation.VirtualScreen
        Dim borderPx As Integer = 0
        ' Scale maps the virtual screen (all monitors) onto the form height, e.g. 270 / 1080 =
        ' 0.25; the map reports its required size for that scale with no border, sits at the
        ' origin, and the form takes exactly that size.
        Dim scale = CDbl(newHeight) / CDbl(virtualBounds.Height)
        Dim requiredSize = desktopMap.GetRequiredSize(virtualBounds, scale, borderPx)
        desktopMap.Size = requiredSize
        desktopMap.Position = New Point(0, 0)
        Return New Size(requiredSize.Width, requiredSize.Height)
    End Function

    ''' <summary>
    ''' Each eye becomes a square 4 px shorter than the height, spaced by 10% of its side: for
    ''' height 100 the eyes are 96 px with spacing 10 and a total of 202, so in a 210 px form the
    ''' left eye starts at x 4 and the right at 110, both at y 1. With other than one or two eyes,
    ''' the eyes are resized but not moved.
    ''' </summary>
    Private Shared Sub ResizeEyes(drawables As IList(Of DrawableControlAbstract), newHeight As Integer, formWidth As Integer)
        Dim eyeSize = newHeight - 4
        Dim spacing = CInt(eyeSize * 0.1)
        Dim eyes = drawables.OfType(Of EyeDrawable)().ToList()
        For Each eye In eyes
            eye.Size = New Size(eyeSize, eyeSize)
        Next
        If eyes.Count = 1 Then
            Dim x = (formWidth - eyeSize) \ 2
            eyes(0).Position = New Point(x, 1)
        ElseIf eyes.Count = 2 Then
            Dim totalWidth = eyeSize * 2 + spacing
            Dim leftX = (formWidth - totalWidth) \ 2
            eyes(0).Position = New Point(leftX, 1)
            eyes(1).Position = New Point(leftX + eyeSize + spacing, 1)
        End If
    End Sub

    Private Shared Sub ResizePointer(drawables As IList(Of DrawableControlAbstract), formWidth As Integer, formHeight As Integer)
        Dim smartControls = drawables.OfType(Of SmartGraphicDrawable)().ToList()
        For Each smartControl In smartControls
            ' The margin is 1.5% of the shorter form side, kept between 1 and 20: a 1000x400 form
            ' gives 6, so the graphic is 988x388 at (6,6), while a 2000x1600 form would give 24
            ' and is capped at 20.
            Dim refs = Math.Max(1, Math.Min(formWidth, formHeight))
            Dim margin = Math.Max(1, Math.Min(20, CInt(refs * 0.015)))
            smartControl.Size = New Size(formWidth - (2 * margin), formHeight - (2 * margin))
            smartControl.Position = New Point(margin, margin)
        Next
    End Sub

    Private Shared Function ResizeCustomProfile(drawables As IList(Of DrawableControlAbstract), finalSize As Size, profile As EyeProfileStructure) As Size
        ' Scales each control relative to the design height, which is floored at 1. For
        ' DesignHeight 200 and a height of 100, the factor 0.5 turns an 81 px wide control into 41
        ' (40.5 rounded away from zero), and sizes never drop below 1.
        Dim designHeight As Integer = Math.Max(1, profile.DesignHeight)
        Dim scaleFactor = CDbl(finalSize.Height) / CDbl(designHeight)
        For Each drawable In drawables
            ' Drawables are matched to definitions by ID; a drawable with no matching ID keeps its
            ' geometry, and with duplicate IDs the first definition wins.
            Dim def As ControlDefinition = profile.Controls.FirstOrDefault(Function(c) c.ID = drawable.ID)
            If def IsNot Nothing Then
                If TypeOf drawable Is CpuNetworkGaugeDrawable Then
                    Dim cpuDrawable = CType(drawable, CpuNetworkGaugeDrawable)
                    ' CPU gauges span the form width minus 12 and keep their fixed content height;
                    ' only their position is scaled, and CInt there rounds halves to even rather
                    ' than away from zero.
                    Dim controlWidth = finalSize.Width - 12  ' Account for left/right padding
                    drawable.Size = New Size(controlWidth, cpuDrawable.FixedContentHeight)
                    Dim xPos = CInt(def.Position.X * scaleFactor)
                    Dim yPos = CInt(def.Position.Y * scaleFactor)
                    drawable.Position = New Point(xPos, yPos)
                Else
                    Dim scaledWidth = Math.Max(1, CInt(Math.Round(def.Size.Width * scaleFactor, MidpointRounding.AwayFromZero)))
                    Dim scaledHeight = Math.Max(1, CInt(Math.Round(def.Size.Height * scaleFactor, MidpointRounding.AwayFromZero)))
                    Dim scaledX = CInt(Math.Round(def.Position.X * scaleFactor, MidpointRounding.AwayFromZero))
                    Dim scaledY = CInt(Math.Round(def.Position.Y * scaleFactor, MidpointRounding.AwayFromZero))
                    drawable.Size = New Size(scaledWidth, scaledHeight)
                    drawable.Position = New Point(scaledX, scaledY)
                End If
            End If
        Next
        Return finalSize
    End Function

    Friend Shared Function EnsureCpuGaugeFormFits(drawables As IList(Of DrawableControlAbstract), finalSize As Size, profile As EyeProfileStructure) As Size
        Dim cpuDrawable = drawables.OfType(Of CpuNetworkGaugeDrawable)().FirstOrDefault()
        ' With no gauge present, a 220x90 gauge is assumed.
        Dim baseSize As Size = If(cpuDrawable IsNot Nothing, cpuDrawable.Size, New Size(220, 90))

        Const horizontalPad As Integer = 2 + 4
        Const rightChrome As Integer = 12
        Const topPad As Integer = 6
        Const bottomPad As Integer = 6

        ' Width adds 6 px of left padding and 12 px of right chrome, with a floor of 160. A 220x90
        ' gauge gives a 238x102 form with the gauge at (6,6) and 220 wide, while a 100 px gauge is
        ' widened to 142 to fill a 160 px form.
        Dim minFormWidth As Integer = Math.Max(160, baseSize.Width + horizontalPad + rightChrome)
        Dim gaugeHeight As Integer = baseSize.Height
        Dim formHeight As Integer = gaugeHeight + topPad + bottomPad

        If cpuDrawable IsNot Nothing Then
            Dim gaugeWidth As Integer = minFormWidth - (horizontalPad + rightChrome)
            cpuDrawable.Size = New Size(gaugeWidth, gaugeHeight)
            cpuDrawable.Position = New Point(horizontalPad, topPad)
        End If

        Return New Size(minFormWidth, formHeight)
    End Function

    Friend Shared Function GetCpuGaugeFormSize(drawables As IList(Of DrawableControlAbstract), profile As EyeProfileStructure) As Size
        Dim cpuDrawable = drawables.OfType(Of CpuNetworkGaugeDrawable)().FirstOrDefault()
        ' Uses the gauge's preferred size when a gauge exists and reports a non-empty size,
        ' otherwise 220x90; EnsureCpuGaugeFormFits then computes the form size and also sizes and
        ' places the gauge.
        Dim preferredSize As Size? = cpuDrawable?.GetPreferredSize()
        Dim baseSize As Size = If(preferredSize.HasValue AndAlso preferredSize.Value <> Size.Empty, preferredSize.Value, New Size(220, 90))
        Return EnsureCpuGaugeFormFits(drawables, baseSize, profile)
    End Function

    ''' <summary>
    ''' Returns the same Documents subfolder that ProfileInstaller writes profiles into.
    ''' </summary>
    Public Shared Function GetUserProfilesRoot() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MouseEyes")
    End Function

End Class
