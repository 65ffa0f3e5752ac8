''' <summary>
''' Monitor geometry for the desktop map: each monitor's rectangle in pixels and the way back from
''' a map point to a desktop point.
''' </summary>
Public NotInheritable Class MonitorMapGeometry

    Public Class MonitorInfo
        Public Property Bounds As Rectangle
        Public Property PhysicalWidth As Integer
        Public Property PhysicalHeight As Integer
    End Class

    ''' <summary>
    ''' The monitor's desktop bounds and its size in pixels, as the screen reports them.
    ''' </summary>
    Public Shared Function GetMonitorInfo(scr As Screen) As MonitorInfo
        Return New MonitorInfo With {.Bounds = scr.Bounds, .PhysicalWidth = scr.Bounds.Width, .PhysicalHeight = scr.Bounds.Height}
    End Function

    ''' <summary>
    ''' The monitor on the map: its desktop origin with its size in pixels.
    ''' </summary>
    Public Shared Function GetDisplayMapRect(scr As Screen) As Rectangle
        Dim info = GetMonitorInfo(scr)
        Return New Rectangle(info.Bounds.X, info.Bounds.Y, info.PhysicalWidth, info.PhysicalHeight)
    End Function

    ''' <summary>
    ''' The inverse of GetDisplayMapRect: finds the monitor whose map rect holds the point (else the
    ''' nearest one) and scales the offset in it from pixels to that monitor's bounds. Example: a
    ''' point 100 px right of a monitor's map rect lands Bounds.X + 100 * Bounds.Width /
    ''' PhysicalWidth, which is Bounds.X + 100 while both widths agree.
    ''' </summary>
    Public Shared Function DisplayMapToDesktopPoint(displayPt As Point) As Point
        Dim scr = Screen.AllScreens.OrderBy(Function(s) DistanceSquared(GetDisplayMapRect(s), displayPt)).First()
        Dim info = GetMonitorInfo(scr)
        Dim mapRect = GetDisplayMapRect(scr)
        Return New Point(
            info.Bounds.X + CInt((displayPt.X - mapRect.X) * info.Bounds.Width / Math.Max(1, info.PhysicalWidth)),
            info.Bounds.Y + CInt((displayPt.Y - mapRect.Y) * info.Bounds.Height / Math.Max(1, info.PhysicalHeight)))
    End Function

    ''' <summary>Zero inside the rectangle, else the squared distance to its nearest pixel.</summary>
    Private Shared Function DistanceSquared(r As Rectangle, p As Point) As Long
        Dim dx As Long = Math.Max(0, Math.Max(r.Left - p.X, p.X - (r.Right - 1)))
        Dim dy As Long = Math.Max(0, Math.Max(r.Top - p.Y, p.Y - (r.Bottom - 1)))
        Return dx * dx + dy * dy
    End Function
End Class
