' Draws a scaled map of every monitor in the virtual desktop, highlights the monitor under the
' mouse, marks the cursor with a dot, and paints red bars along the control's sides for groups of
' off-screen windows reported by ExternalWindowScanner. Update runs first on each tick: it reads
' the cursor, rescans hints, computes the map scale and origin, finds the physical monitor under
' the parent form's centre, builds edge targets and drives the hover tooltip. Draw repeats the
' scale and origin maths from the stored virtual-desktop rectangle and paints from the state
' Update left. OnDoubleClick reads the same fields: a hit on an edge target pulls the listed
' windows back through RelocateAll, and otherwise a click inside the map moves the cursor to the
' matching desktop point.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>
''' –¡–∞–ª–ª–æ–Ω–Ω–∞—è –∫–∞—Ä—Ç–∞: –æ—Ç–æ–±—Ä–∞–∂–∞–µ—Ç –æ—Ç–Ω–æ—Å–∏—Ç–µ–ª—å–Ω–æ–µ —Ä–∞—Å–ø–æ–ª–æ–∂–µ–Ω–∏–µ –º–æ–Ω–∏—Ç–æ—Ä–æ–≤.
''' </summary>
Partial Public Class DesktopMapDrawable : Inherits DrawableControlAbstract

    ''' <summary>
    ''' Win32 entry point in Shcore that returns a monitor's DPI through the two ByRef values; its
    ''' Integer result is an HRESULT, zero on success.
    ''' </summary>
    <DllImport("Shcore.dll")>
    Private Shared Function GetDpiForMonitor(hmonitor As IntPtr, dpiType As Integer, ByRef dpiX As UInteger, ByRef dpiY As UInteger) As Integer
    End Function
    ''' <summary>
    ''' Passed as dpiType to request the effective (scaled) DPI rather than the angular or raw one.
    ''' </summary>
    Private Const MDT_EFFECTIVE_DPI As Integer = 0

    Public Property ShowMouseDot As Boolean = True

    Public Property ScreenColor As Color = Color.DarkGray
    Public Property MouseDotColor As Color = Color.Black
    Public Property MouseScreenColor As Color = Color.White
    Public Property OutlineColor As Color = Color.Black

    ''' <summary>
    ''' Desktop-space cursor position captured in Update; Draw uses it both to pick the highlighted
    ''' monitor and to place the dot, so both reflect the last Update rather than the moment of
    ''' painting.
    ''' </summary>
    Private mousePosition As Point

    ' –≤–≤–µ—Ä—Ö—É –∫–ª–∞—Å—Å–∞
    Private _virtualDesktop As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Map pixels per desktop pixel from the last Update; OnDoubleClick divides by it, which is why
    ''' it is checked to be above 0.0001 there.
    ''' </summary>
    Private _scale As Double = 1.0
    ''' <summary>
    ''' Starts as an empty array rather than Nothing so Count checks work before the first Update;
    ''' replaced on every Update and after an edge double-click.
    ''' </summary>
    Private _externalHints As IReadOnlyList(Of ExternalWindowScanner.ExternalHint) = Array.Empty(Of ExternalWindowScanner.ExternalHint)()

    ' –¢–∞—Ä–≥–µ—Ç—ã –∫—Ä–∞—Å–Ω—ã—Ö —Ä–∏—Å–æ—á–µ–∫ –ø–æ –∫—Ä–æ–º–∫–∞–º
    Private Class EdgeTarget
        Public Property VisibleBar As Rectangle      ' –∫—É–¥–∞ —Ä–∏—Å—É–µ–º (–±–µ–∑ –±–æ–ª—å—à–æ–π –≤–∏–¥–∏–º–æ–π –æ–±–ª–∞—Å—Ç–∏)
        Public Property HitRect As Rectangle         ' —Ä–∞–∑—à–∏—Ä–µ–Ω–Ω–∞—è –ª–æ–≤—É—à–∫–∞ –º—ã—à–∏
        Public Property Edge As ExternalWindowScanner.EdgeSide
    End Class

    ''' <summary>
    ''' Bars for the current hints, in coordinates whose origin is the control's top-left corner
    ''' (0,0), not Position; Draw paints them and Update hit-tests the hover against them.
    ''' </summary>
    Private _edgeTargets As New List(Of EdgeTarget)()
    ''' <summary>
    ''' Separate copy of the last non-empty target set; OnDoubleClick falls back to it when the
    ''' current set is empty, so a click still lands if a scan briefly returns no hints.
    ''' </summary>
    Private _lastEdgeTargets As New List(Of EdgeTarget)()
    ''' <summary>
    ''' Copy of the last non-empty hint list, used for tooltip titles and RelocateAll when the
    ''' current scan is empty; Nothing until hints have been seen once.
    ''' </summary>
    Private _lastNonEmptyHints As IReadOnlyList(Of ExternalWindowScanner.ExternalHint)

    ' –ª–æ–∫–∞–ª—å–Ω–∞—è –Ω–µ–ø—Ä—è–º–æ—É–≥–æ–ª—å–Ω–∞—è –≥–µ–æ–º–µ—Ç—Ä–∏—è (–¥–ª—è –∫—Ä—É–ø–Ω–æ–≥–æ ¬´–ø–ª—è–º–∫–∞¬ª —É –¥–≤–æ–π–Ω–æ–≥–æ –∫–ª–∏–∫–∞)
    Private _mapRect As Rectangle = Rectangle.Empty                      ' –æ–±—â–∏–π –ø—Ä—è–º–æ—É–≥–æ–ª—å–Ω–∏–∫ –∫–∞—Ä—Ç—ã –ø–æ–¥ –≤—Å—é –≤–∏—Ä—Ç—É–∞–ª–∫—É
    ''' <summary>
    ''' Set in Update from the monitor under the parent form's centre; every hint is classified
    ''' against this rectangle, so the bars describe sides of that monitor.
    ''' </summary>
    Private _hostMonPhys As Rectangle = Rectangle.Empty                  ' —Ñ–∏–∑. –≥—Ä–∞–Ω–∏—Ü—ã –º–æ–Ω–∏—Ç–æ—Ä–∞ (–≥–¥–µ –≤–∏—Çr-proj okno –ø–æ —Ü–µ–Ω—Ç—Ä—É)
    ''' <summary>
    ''' Host monitor's card in map coordinates, built in Update with the same origin and scale as
    ''' _mapRect.
    ''' </summary>
    Private _hostMonMap As Rectangle = Rectangle.Empty                   ' –∫–∞—Ä—Ç–æ—á–∫–∞ –º–æ–Ω–∏—Ç–æ—Ä–∞ –Ω–∞ –∫–∞—Ä—Ç–µ (–≤ IThink-–∫–æ–æ—Ä–¥–∏–Ω–∞—Ç–∞—Ö UI)


    Public Overrides ReadOnly Property Description As String
        Get
            Return "Desktop Map"
        End Get
    End Property

    ''' <summary>
    ''' Size needed to show virtualBounds at a fixed scale with padding on every side; e.g. a
    ''' 3840x1080 desktop at 0.05 with padding 5 gives 192+10 by 54+10, i.e. 202x64.
    ''' </summary>
    Public Function GetRequiredSize(virtualBounds As Rectangle, scale As Double, padding As Integer) As Size
        Dim w As Integer = CInt(virtualBounds.Width * scale)
        Dim h As Integer = CInt(virtualBounds.Height * scale)
        Return New Size(w + 2 * padding, h + 2 * padding)
    End Function


    ''' <summary>
    ''' Owned by this control and disposed with it; zero delays let the tip appear on the first
    ''' Update that lands on an edge, and AutoPopDelay limits how long it stays.
    ''' </summary>
    Private ReadOnly _toolTip As New ToolTip() With {
      .IsBalloon = False,
      .UseFading = True,
      .UseAnimation = True,
      .ShowAlways = True,
      .InitialDelay = 0,
      .ReshowDelay = 0,
      .AutomaticDelay = 0,
      .AutoPopDelay = 5000
    }

    ''' <summary>
    ''' _lastTipText and _lastTipEdge remember what is on screen, so Update calls Show only when the
    ''' hovered edge or its title list changes rather than on every tick.
    ''' </summary>
    Private _lastTipText As String = Nothing
    Private _lastTipEdge As ExternalWindowScanner.EdgeSide? = Nothing
    ''' <summary>
    ''' TickCount of the last Show; together with MIN_VISIBLE_MS it keeps a freshly shown tip up for
    ''' at least 450 ms even if the cursor leaves the hit strip at once.
    ''' </summary>
    Private _lastShowTick As Integer = 0
    Private Const MIN_VISIBLE_MS As Integer = 450

    ''' <summary>
    ''' Per-tick state refresh; nothing here invalidates the control, so what appears depends on the
    ''' host calling Draw afterwards.
    ''' </summary>
    Public Overrides Sub Update()
        ' Without a parent form there is no cursor source or monitor to anchor to, so all state
        ' stays as it was.
        If ParentForm Is Nothing Then Return

        Dim frm = ParentForm
        ' –∫—É—Ä—Å–æ—Ä –Ω—É–∂–µ–Ω –¥–ª—è –ø–æ–¥—Å–≤–µ—Ç–∫–∏ —Ç–µ–∫—É—â–µ–≥–æ/–ø–æ–¥—Å–∫–∞–∑–æ–∫ ‚Äî –ø—Ä–æ—Å—Ç–æ –æ–±—Ä–∞–±–∞—Ç—ã–≤–∞–µ–º, –±–µ–∑ —Ä–µ—Ç—É—Ä–Ω–∞
        mousePosition = ParentForm.GlobalMousePosition

        ' –∫–µ—à –ø–æ —Å–µ–∫—É–Ω–¥–µ, –∞–Ω—Ç–∏–º–µ—Ä—Ü–∞–Ω–∏–µ ‚Äî –±–µ–∑ Invalidate —Å—é–¥–∞
        _externalHints = ExternalWindowScanner.ScanIfNeeded()

        ' –ì–µ–æ–º–µ—Ç—Ä–∏—è –¥–ª—è –ª–µ–≤–æ–≥–æ –∫–ª–∏–∫–∞ (–æ—Å—Ç–∞–≤—å –∫–∞–∫ –µ—Å—Ç—å)
        Dim vb As Rectangle = SystemInformation.VirtualScreen
        ' Stored so Draw and OnDoubleClick work from the same desktop rectangle this Update
        ' scaled.
        Me._virtualDesktop = vb
        Dim padding As Integer = 5
        ' The floor of 1 keeps the scales positive even when the control is smaller than its
        ' padding.
        Dim availW As Integer = Math.Max(1, Me.Size.Width - 2 * padding)
        Dim availH As Integer = Math.Max(1, Me.Size.Height - 2 * padding)
        Dim scaleX As Double = availW / Math.Max(1, vb.Width)
        Dim scaleY As Double = availH / Math.Max(1, vb.Height)
        ' One uniform scale from the tighter axis keeps monitor proportions; e.g. a 300x200
        ' control leaves 290x190, and a 3840x1080 desktop gives scaleX 0.0755 and scaleY 0.176, so
        ' scale is 0.0755 and the map is 290x82.
        Dim scale As Double = Math.Min(scaleX, scaleY)
        Dim mapW As Integer = CInt(vb.Width * scale)
        Dim mapH As Integer = CInt(vb.Height * scale)
        ' Centres the map in the leftover space and offsets by Position; in the example above ox
        ' is Position.X+5 and oy is Position.Y+5+(190-82)\2, i.e. Position.Y+59.
        Dim ox As Integer = Position.X + padding + (availW - mapW) \ 2
        Dim oy As Integer = Position.Y + padding + (availH - mapH) \ 2
        _mapRect = New Rectangle(ox, oy, mapW, mapH)
        Me._scale = scale

        ' The host monitor follows the parent form's centre in screen coordinates, so moving the
        ' form to another display changes which side each hint is classified to.
        Dim frmMid As New Point(frm.Location.X + frm.Width \ 2, frm.Location.Y + frm.Height \ 2)
        _hostMonPhys = ExternalWindowScanner.GetPhysicalMonitorForPoint(frmMid)
        Dim hostMonMap As Rectangle = New Rectangle(
        ox + CInt((_hostMonPhys.Left - vb.Left) * scale),
        oy + CInt((_hostMonPhys.Top - vb.Top) * scale),
        CInt(_hostMonPhys.Width * scale),
        CInt(_hostMonPhys.Height * scale))
        _hostMonMap = hostMonMap

        ' –†–∏—Å—É–µ–º –∫—Ä–∞—Å–Ω—ã–µ –∫—Ä–æ–º–∫–∏ —Ç–∞–º, –≥–¥–µ –ï–°–¢–¨ –æ—Ñ-—ç–∫—Ä–∞–Ω–Ω—ã–µ –æ–∫–Ω–∞
        _edgeTargets.Clear()
        ' A fresh list is built because the Clear above empties whatever list _edgeTargets last
        ' pointed at, which is also the previous newTargets.
        Dim newTargets As New List(Of EdgeTarget)
        ' Any non-empty scan rebuilds the targets; an empty or Nothing result leaves no bars but
        ' keeps the fallback lists from earlier scans.
        If _externalHints IsNot Nothing AndAlso _externalHints.Count > 0 Then

            ' Each hint is classified against the host monitor and grouped by side, so several
            ' windows off the same side share a single bar.
            Dim markers = _externalHints _
            .Select(Function(h) New With {.Hint = h, .Edge = ClassifyEdgeRelativeToMonitor(h.Bounds, _hostMonPhys)}) _
            .GroupBy(Function(x) x.Edge) _
            .ToList()

            ' The hit strip is 10 px thicker than the bar and shares its outer edge, so pointing
            ' just inside the bar still counts.
            Const BAR As Integer = 14       ' —Ç–æ–ª—â–∏–Ω–∞ –≤–∏–¥–∏–º–æ–π –∫—Ä–∞—Å–Ω–æ–π –ø–æ–ª–æ—Å—ã
            Const HIT As Integer = 24       ' —Ç–æ–ª—â–∏–Ω–∞ –ª–æ–≤—É—à–∫–∏ –º—ã—à–∏ (–¥–ª—è ¬´–ø–æ–ø–∞–¥–∞–ª–∫–∏¬ª)

            ' –ì—Ä–∞–Ω–∏—Ü—ã –∫–æ–Ω—Ç—Ä–æ–ª–ª–∞, —á—Ç–æ–±—ã –Ω–∏—á–µ–≥–æ –Ω–µ –≤—ã–µ–∑–∂–∞–ª–æ –∑–∞ –∫—Ä–∞—è
            Dim ctlBounds As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)

            For Each group In markers
                Dim edge As ExternalWindowScanner.EdgeSide = group.Key

                ' –í–∏–¥–∏–º–∞—è –ø–æ–ª–æ—Å–∞ (VisibleBar) –∏ —à–∏—Ä–æ–∫–∞—è –ª–æ–≤—É—à–∫–∞ (HitRect)
                ' –°–Ω–∞—á–∞–ª–∞ —Å—á–∏—Ç–∞–µ–º —Å—ã—Ä–æ–π –ø—Ä—è–º–æ—É–≥–æ–ª—å–Ω–∏–∫, –ø–æ—Ç–æ–º –æ–±—Ä–µ–∑–∞–µ–º –ø–æ ctlBounds
                Dim barRect As Rectangle
                Dim hitRect As Rectangle

                ' Bars span the whole control, not the map rectangle; e.g. with width 300 a Right
                ' bar covers x 286 to 299 and its hit strip x 276 to 299.
                Dim areaLeft As Integer = 0
                Dim areaTop As Integer = 0
                Dim areaW As Integer = Me.Size.Width
                Dim areaH As Integer = Me.Size.Height

                ' An EdgeSide outside these four cases leaves both rectangles empty, and the size
                ' check below drops it.
                Select Case edge
                    Case ExternalWindowScanner.EdgeSide.Left
                        barRect = New Rectangle(areaLeft, areaTop, BAR, areaH)
                        hitRect = New Rectangle(areaLeft, areaTop, HIT, areaH)

                    Case ExternalWindowScanner.EdgeSide.Right
                        barRect = New Rectangle(areaLeft + areaW - BAR, areaTop, BAR, areaH)
                        hitRect = New Rectangle(areaLeft + areaW - HIT, areaTop, HIT, areaH)

                    Case ExternalWindowScanner.EdgeSide.Top
                        barRect = New Rectangle(areaLeft, areaTop, areaW, BAR)
                        hitRect = New Rectangle(areaLeft, areaTop, areaW, HIT)

                    Case ExternalWindowScanner.EdgeSide.Bottom
                        barRect = New Rectangle(areaLeft, areaTop + areaH - BAR, areaW, BAR)
                        hitRect = New Rectangle(areaLeft, areaTop + areaH - HIT, areaW, HIT)
                End Select

                ' –≥–∞—Ä–∞–Ω—Ç–∏—Ä—É–µ–º, —á—Ç–æ–±—ã –ø—Ä—è–º–æ—É–≥–æ–ª—å–Ω–∏–∫ –Ω–µ –≤—ã—Ö–æ–¥–∏–ª –∑–∞ –ø—Ä–µ–¥–µ–ª—ã –∫–æ–Ω—Ç—Ä–æ–ª–∞
                barRect = Rectangle.Intersect(barRect, ctlBounds)
                hitRect = Rectangle.Intersect(hitRect, ctlBounds)

                ' Only a bar with area after clipping becomes a target; a control narrower than
                ' the bar still gets a clipped bar.
                If barRect.Width > 0 AndAlso barRect.Height > 0 Then
                    newTargets.Add(New EdgeTarget With {
                    .VisibleBar = barRect,
                    .HitRect = hitRect,
                    .Edge = edge
                })
                End If
            Next

            Me._edgeTargets = newTargets

            ' ‚òÜ NEW: –∑–∞–ø–æ–º–∏–Ω–∞–µ–º –ø–æ—Å–ª–µ–¥–Ω–∏–µ –Ω–µ–ø—É—Å—Ç—ã–µ –ø–æ–ø–∞–¥–∞–ª–∫–∏ –¥–ª—è –¥–≤–æ–π–Ω–æ–≥–æ –∫–ª–∏–∫–∞
            Me._lastEdgeTargets = newTargets.
                              Select(Function(t) New EdgeTarget With {
                              .VisibleBar = t.VisibleBar,
                              .HitRect = t.HitRect,
                              .Edge = t.Edge}).
                              ToList()

            ' —Ñ–æ–ª–±—ç–∫ –Ω–∞ —Å–ª—É—á–∞–π, –µ—Å–ª–∏ —Å–ø–∏—Å–æ–∫ –≤—Ä–µ–º–µ–Ω–Ω–æ –æ–∫–∞–∂–µ—Ç—Å—è –ø—É—Å—Ç—ã–º
            _lastNonEmptyHints = _externalHints.ToList()

        Else
            ' –æ—Ñ-—ç–∫—Ä–∞–Ω–Ω—ã—Ö –æ–∫–æ–Ω –ù–ï–¢ ‚Äî —Å–±—Ä–∞—Å—ã–≤–∞–µ–º —Ç–∞—Ä–≥–µ—Ç—ã (–Ω–∏–∫–∞–∫–∏—Ö –∫—Ä–∞—Å–Ω—ã—Ö –∫—Ä–æ–º–æ–∫)
            _edgeTargets.Clear()
        End If

        ' Any exception in the hover logic is swallowed, so tooltip trouble never stops the tick;
        ' the geometry and targets above are already stored.
        Try

            Dim f = ParentForm
            Dim p = f.PointToClient(Cursor.Position)
            ' Converts the cursor to the control's own coordinates by subtracting Position,
            ' matching the (0,0)-based hit rectangles.
            Dim loc As Point = New Point(p.X - Position.X, p.Y - Position.Y)

            ' Hit strips grow by 2 px each way for hover only; where two strips overlap at a
            ' corner, the first target in the list wins.
            Dim hitTarget = _edgeTargets?.FirstOrDefault(Function(t)
                                                             Dim hr = t.HitRect
                                                             hr.Inflate(2, 2)
                                                             Return hr.Contains(loc)
                                                         End Function)


            ' Falls back to the last non-empty hints so the tip keeps its titles while a scan is
            ' momentarily empty.
            Dim visibleHints = (If(_externalHints IsNot Nothing AndAlso _externalHints.Count > 0,
                        _externalHints, _lastNonEmptyHints))
            If hitTarget IsNot Nothing Then

                ' Titles come from hints whose own Edge equals the hovered target's side,
                ' deduplicated and capped at 20 lines.
                Dim titles = visibleHints.
                Where(Function(h) h.Edge = hitTarget.Edge).
                Select(Function(h) h.Title).
                Distinct().
                Take(20).
                ToArray()

                Dim newText As String = If(titles.Length = 0, "Off-screen windows",
                                           "Off-screen windows:" & Environment.NewLine &
                                           String.Join(Environment.NewLine, titles))

                ' A first hover has no stored edge, so it always counts as a change.
                Dim edgeChanged = (Not _lastTipEdge.HasValue OrElse _lastTipEdge.Value <> hitTarget.Edge)
                Dim textChanged = (_lastTipText <> newText)
                If edgeChanged OrElse textChanged Then
                    _toolTip.SetToolTip(f, newText)
                    ' Shown 16 px right of and below the cursor in parent-form client coordinates
                    ' for 3500 ms.
                    _toolTip.Show(newText, f, p + New Size(16, 16), 3500) ' ttDuration –º–æ–∂–Ω–æ –ø–æ—Å—Ç–∞–≤–∏—Ç—å –ø–æ–±–æ–ª—å—à–µ
                    _lastTipText = newText
                    _lastTipEdge = hitTarget.Edge
                    _lastShowTick = Environment.TickCount
                End If
            Else
                ' –≤—ã—à–ª–∏ –∏–∑ hit-–±–æ–∫—Å–∞ ‚Äî —Å–∫—Ä—ã–≤–∞–µ–º –ø–æ–¥—Å–∫–∞–∑–∫—É –∏ –ù–ï –¥–∞–µ–º –µ–π ¬´–∑–∞–ª–∏–ø–Ω—É—Ç—å¬ª
                If _lastTipText IsNot Nothing AndAlso (Environment.TickCount - _lastShowTick >= MIN_VISIBLE_MS) Then
                    ' Reached only when a tip is up and has been visible at least MIN_VISIBLE_MS;
                    ' clearing the stored edge and text makes the next hover show it again.
                    _toolTip.Hide(f)
                    _toolTip.SetToolTip(f, Nothing)
                    _lastTipText = Nothing
                    _lastTipEdge = Nothing
                    _lastShowTick = 0
                End If
            End If
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Paints from state left by Update and needs _virtualDesktop set at least once; it repeats the
    ''' scale and origin maths so _mapRect also follows the current control size.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, showDots As Boolean)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver

        ' –†–∏—Å—É–µ–º –≤—Å–µ –º–æ–Ω–∏—Ç–æ—Ä—ã —Å —É—á—ë—Ç–æ–º –Ω–µ–ø—Ä—è–º–æ—É–≥–æ–ª—å–Ω–æ–≥–æ –º–∞—Å—à—Ç–∞–±–∞ (DPI per-monitor)
        ' –°–¥–≤–∏–≥–∞–µ–º –≤–∏—Ä—Ç—É–∞–ª—å–Ω—ã–π —Ä–∞–±–æ—á–∏–π —Å—Ç–æ–ª –Ω–∞ (0,0) –∏ –º–∞—Å—à—Ç–∞–±–∏—Ä—É–µ–º –µ–≥–æ –ø–æ–¥ –¥–æ—Å—Ç—É–ø–Ω—É—é –æ–±–ª–∞—Å—Ç—å
        Dim bounds = Me._virtualDesktop
        If bounds.IsEmpty Then Return

        Dim padding As Integer = 5
        Dim availW As Integer = Math.Max(1, Me.Size.Width - 2 * padding)
        Dim availH As Integer = Math.Max(1, Me.Size.Height - 2 * padding)
        Dim scaleX As Double = availW / Math.Max(1, bounds.Width)
        Dim scaleY As Double = availH / Math.Max(1, bounds.Height)
        Dim scale As Double = Math.Min(scaleX, scaleY)

        ' –ü–æ–ª–Ω–æ—Å—Ç—å—é –ø–µ—Ä–µ—Ä–∏—Å–æ–≤—ã–≤–∞–µ–º –∫–∞—Ä—Ç—É –ø—Ä–∏ –∫–∞–∂–¥–æ–º –æ–±–Ω–æ–≤–ª–µ–Ω–∏–∏ (–Ω–∞ —Å–ª—É—á–∞–π –∏–∑–º–µ–Ω–µ–Ω–∏—è –º–æ–Ω–∏—Ç–æ—Ä–æ–≤)

        Dim mapW As Integer = CInt(bounds.Width * scale)
        Dim mapH As Integer = CInt(bounds.Height * scale)
        ' Same centring as Update, so monitor cards, the dot and _mapRect share one origin.
        Dim originX As Integer = Position.X + padding + (availW - mapW) \ 2
        Dim originY As Integer = Position.Y + padding + (availH - mapH) \ 2
        ' –ó–∞–ø–æ–º–∏–Ω–∞–µ–º –ø—Ä—è–º–æ—É–≥–æ–ª—å–Ω–∏–∫ –≤—Å–µ–π –∫–∞—Ä—Ç—ã –¥–ª—è —Ç–æ—á–Ω–æ–≥–æ –æ–±—Ä–∞—Ç–Ω–æ–≥–æ –º–∞–ø–ø–∏–Ω–≥–∞ –ø—Ä–∏ –¥–≤–æ–π–Ω–æ–º –∫–ª–∏–∫–µ
        _mapRect = New Rectangle(originX, originY, mapW, mapH)

        ' –ü–µ—Ä–µ–±–∏—Ä–∞–µ–º –º–æ–Ω–∏—Ç–æ—Ä—ã, –ø–µ—Ä–µ–≤–æ–¥–∏–º –≤ —ç–∫—Ä–∞–Ω–Ω—ã–µ –∏ –∫–∞—Ä—Ç—ã–Ω—ã–µ –∫–æ–æ—Ä–¥–∏–Ω–∞—Ç—ã –æ—Ç–¥–µ–ª—å–Ω–æ
        Dim mapRects As List(Of Rectangle) = Screen.AllScreens.Select(Function(s) MonitorMapGeometry.GetDisplayMapRect(s)).ToList()

        ' Each monitor is placed by the same offset and scale as the map; e.g. a monitor at
        ' desktop x 1920 with scale 0.0755 starts 145 px right of originX.
        For Each mapRect In mapRects

            Dim mx As Integer = originX + CInt((mapRect.Left - bounds.Left) * scale)
            Dim my As Integer = originY + CInt((mapRect.Top - bounds.Top) * scale)
            Dim mw As Integer = CInt(mapRect.Width * scale)
            Dim mh As Integer = CInt(mapRect.Height * scale)
            Dim rect As New Rectangle(mx, my, mw, mh)

            ' The highlight test compares the unscaled monitor rectangle with the desktop cursor
            ' position from Update.
            Dim isMouseScreen As Boolean = mapRect.Contains(New Point(Me.mousePosition.X, Me.mousePosition.Y))
            Using sb As New SolidBrush(If(isMouseScreen, MouseScreenColor, ScreenColor))
                g.FillRectangle(sb, rect)
            End Using
            Using pen As New Pen(OutlineColor, 1)
                g.DrawRectangle(pen, rect)
            End Using

        Next

        ' –†–∏—Å—É–µ–º —Ç–æ—á–∫—É –º—ã—à–∏ (–∏—Å–ø–æ–ª—å–∑—É–µ–º –∫–∞—Ä—Ç—ã–Ω–Ω—ã–µ –∫–æ–æ—Ä–¥–∏–Ω–∞—Ç—ã, –∞ –Ω–µ DPI-–ª–æ–∂–Ω—ã–µ —ç–∫—Ä–∞–Ω–Ω—ã–µ)
        If Me.ShowMouseDot Then
            Dim dot As Integer = 6
            ' The dot maps the cursor with the same origin and scale and is centred on that point
            ' by subtracting half its 6 px size.
            Dim dx As Integer = originX + CInt((Me.mousePosition.X - bounds.Left) * scale)
            Dim dy As Integer = originY + CInt((Me.mousePosition.Y - bounds.Top) * scale)
            Using sb As New SolidBrush(Me.MouseDotColor)
                g.FillEllipse(sb, New Rectangle(dx - dot \ 2, dy - dot \ 2, dot, dot))
            End Using
        End If

        ' –ö—Ä–∞—Å–Ω—ã–µ —Ä–∏—Å–æ—á–∫–∏ –ø–æ –∫—Ä–∞—è–º
        If _edgeTargets IsNot Nothing AndAlso _edgeTargets.Count > 0 Then
            ' Bars are painted last, over the monitors and the dot, in red at alpha 230 of 255.
            Using sbRed As New SolidBrush(Color.FromArgb(230, Color.Red))
                For Each t In _edgeTargets
                    g.FillRectangle(sbRed, t.VisibleBar)
                Next
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Picks which side of mon a window lies on; the fully-outside tests run Left, Right, Top,
    ''' Bottom in that order, so a window both left of and above the monitor reports Left.
    ''' </summary>
    Private Function ClassifyEdgeRelativeToMonitor(win As Rectangle, mon As Rectangle) As ExternalWindowScanner.EdgeSide
        If win.Right <= mon.Left Then Return ExternalWindowScanner.EdgeSide.Left
        If win.Left >= mon.Right Then Return ExternalWindowScanner.EdgeSide.Right
        If win.Bottom <= mon.Top Then Return ExternalWindowScanner.EdgeSide.Top
        If win.Top >= mon.Bottom Then Return ExternalWindowScanner.EdgeSide.Bottom

        ' For a window overlapping the monitor, the side nearest its centre wins; e.g. monitor
        ' 0,0,1920,1080 and centre (100,500) give 100, 1820, 500, 580, so Left; ties go Left, then
        ' Right, then Top.
        Dim cx As Integer = win.Left + win.Width \ 2
        Dim cy As Integer = win.Top + win.Height \ 2
        Dim dL As Integer = Math.Abs(cx - mon.Left)
        Dim dR As Integer = Math.Abs(cx - mon.Right)
        Dim dT As Integer = Math.Abs(cy - mon.Top)
        Dim dB As Integer = Math.Abs(cy - mon.Bottom)
        Dim minE As Integer = Math.Min(Math.Min(dL, dR), Math.Min(dT, dB))

        If minE = dL Then Return ExternalWindowScanner.EdgeSide.Left
        If minE = dR Then Return ExternalWindowScanner.EdgeSide.Right
        If minE = dT Then Return ExternalWindowScanner.EdgeSide.Top
        Return ExternalWindowScanner.EdgeSide.Bottom
    End Function

    ''' <summary>
    ''' Edge targets take priority over the map; a click that hits neither goes to the base class.
    ''' </summary>
    Public Overrides Sub OnDoubleClick(e As MouseEventArgs)
        ' The click point is compared directly with HitRect and with _mapRect, in the coordinates
        ' the host passes in e.
        Dim clickPt = New Point(e.X, e.Y)

        ' 1) —Å–Ω–∞—á–∞–ª–∞ –∏—â–µ–º —Ç–∞—Ä–≥–µ—Ç –∫—Ä–∞—Å–Ω–æ–π –∫—Ä–æ–º–∫–∏ ‚Äî —Å—Ä–∞–±–æ—Ç–∞–µ—Ç –¥–∞–∂–µ –Ω–∞ 1‚Äì2 px –∑–∞ –ø—Ä–µ–¥–µ–ª–Ω—ã–º–∏ edge-zone
        Dim hit = (If(_edgeTargets IsNot Nothing AndAlso _edgeTargets.Count > 0,
             _edgeTargets, _lastEdgeTargets)) _
          ?.FirstOrDefault(Function(t) t.HitRect.Contains(clickPt))

        If hit IsNot Nothing Then
            ' –µ—Å–ª–∏ —Ç–µ–∫—É—â–∏–π —Å–∫–∞–Ω —Å–µ–π—á–∞—Å –ø—É—Å—Ç ‚Äî –≤–æ–∑—å–º—ë–º –ø–æ—Å–ª–µ–¥–Ω–∏–π –Ω–µ–ø—É—Å—Ç–æ–π
            Dim visibleHints = (If(_externalHints IsNot Nothing AndAlso _externalHints.Count > 0,
                            _externalHints, _lastNonEmptyHints))


            ' RelocateAll gets the current hints or the last non-empty ones; with none to move,
            ' only the rescan and repaint below happen.
            If visibleHints IsNot Nothing AndAlso visibleHints.Count > 0 Then
                ExternalWindowScanner.RelocateAll(visibleHints)
                _toolTip.Hide(ParentForm) ' —É–±–∏—Ä–∞–µ–º hover-tooltip —Ç–∏–ø–∞ "Off-screen windows"
            End If
            ' The scanner is invalidated and rescanned so _externalHints reflects the windows
            ' after relocation before the form repaints.
            ExternalWindowScanner.Invalidate()
            ' —Å–∫–∞–Ω–∏—Ä—É–µ–º –∑–∞–Ω–æ–≤–æ, —á—Ç–æ–±—ã —Å–∫—Ä—ã—Ç—å –∫—Ä–∞—Å–Ω—ã–µ –∫—Ä–æ–º–∫–∏ —É —Ç–µ–ø–µ—Ä—å ¬´–ø—Ä–∏—Ç—è–Ω—É—Ç—ã—Ö¬ª –æ–∫–æ–Ω
            _externalHints = ExternalWindowScanner.ScanIfNeeded()
            ParentForm?.Invalidate()
            _toolTip.Hide(ParentForm) ' —É–±–∏—Ä–∞–µ–º hover-tooltip ‚Äî –æ–Ω –±–æ–ª—å—à–µ –Ω–µ –∞–∫—Ç—É–∞–ª–µ–Ω
            Return
        End If

        ' 2) –∏–Ω–∞—á–µ ‚Äî —Å—Ç–∞—Ä–∞—è –ª–æ–≥–∏–∫–∞ —Ç–µ–ª–µ–ø–æ—Ä—Ç–∞ –º—ã—à–∏ (–±—ã—Å—Ç—Ä—ã–π ¬´—Ä—ã–≤–æ–∫¬ª)
        If _mapRect.Contains(clickPt) AndAlso Not _virtualDesktop.IsEmpty AndAlso _scale > 0.0001 Then
            ' Inverse of the map transform; e.g. with _mapRect.Left 5 and scale 290/3840, a click
            ' at x 150 gives (150-5)/0.0755 = 1920 desktop pixels right of the virtual desktop's
            ' left edge.
            Dim tx As Integer = _virtualDesktop.Left + CInt((e.X - _mapRect.Left) / _scale)
            Dim ty As Integer = _virtualDesktop.Top + CInt((e.Y - _mapRect.Top) / _scale)

            ' üîß —Ç–æ—á–∫–∞, –≥–¥–µ "–ø—Ä–∏–ª–∏–ø–ª–∞" –º—ã—à—å –ø–æ –∫–∞—Ä—Ç–µ
            Dim displayPt As Point = New Point(tx, ty)
            ' –ø–µ—Ä–µ–≤–æ–¥–∏–º –≤ —Ä–µ–∞–ª—å–Ω–æ–µ —ç–∫—Ä–∞–Ω–Ω–æ–µ –ø—Ä–æ—Å—Ç—Ä–∞–Ω—Å—Ç–≤–æ
            Dim screenPt As Point = MonitorMapGeometry.DisplayMapToDesktopPoint(displayPt)
            ' The cursor jumps to the point after MonitorMapGeometry converts it from map-display
            ' space to desktop coordinates.
            System.Windows.Forms.Cursor.Position = screenPt
            Try
                ' A flash overlay marks the new cursor spot; failures to create or show it are
                ' ignored, and the cursor move stands.
                Dim ol As New MouseFlashOverlayForm(screenPt, Nothing)
                ol.Show()
            Catch
            End Try
            Return
        End If
        MyBase.OnDoubleClick(e)
        Return

    End Sub

    ''' <summary>
    ''' True when p lies within thresh pixels of the given side of the control, measured against
    ''' Size; e.g. with width 300 and the default 16, Right is true from x 284 on.
    ''' </summary>
    Private Function IsNearEdge(p As Point, edge As ExternalWindowScanner.EdgeSide, Optional thresh As Integer = 16) As Boolean
        Select Case edge
            Case ExternalWindowScanner.EdgeSide.Left : Return p.X <= thresh
            Case ExternalWindowScanner.EdgeSide.Right : Return (Me.Size.Width - p.X) <= thresh
            Case ExternalWindowScanner.EdgeSide.Top : Return p.Y <= thresh
            Case ExternalWindowScanner.EdgeSide.Bottom : Return (Me.Size.Height - p.Y) <= thresh
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Releases the tooltip only on explicit disposal, and the base class is disposed even if that
    ''' throws.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                _toolTip?.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub


    ' --- –ü–æ–º–æ—â–Ω–∏–∫ –¥–ª—è –º–∞—Å—à—Ç–∞–±–∏—Ä–æ–≤–∞–Ω–∏—è –º–æ–Ω–∏—Ç–æ—Ä–∞: –∏–∑-–∑–∞ per-monitor DPI –¥–ª–∏–Ω–∞ —ç–∫—Ä–∞–Ω–∞ –º–æ–∂–µ—Ç –æ—Ç–ª–∏—á–∞—Ç—å –æ—Ç —Ö–æ—Å—Ç–∞. ‚Äî---
    Public Function GetDisplayMapRect(scr As Screen) As Rectangle
        ' Keeps the monitor's position from its bounds but takes width and height from
        ' PhysicalWidth and PhysicalHeight, so on a scaled monitor the card size follows physical
        ' pixels.
        Dim info = MonitorMapGeometry.GetMonitorInfo(scr)
        Return New Rectangle(info.Bounds.X, info.Bounds.Y, info.PhysicalWidth, info.PhysicalHeight)
    End Function

End Class
