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

    Public Shared Function GetMonitorInfo(scr As Screen) As MonitorInfo
        Return New MonitorInfo With {.Bounds = scr.Bounds, .PhysicalWidth = scr.Bounds.Width, .PhysicalHeight = scr.Bounds.Height}
    End Function

    Public Shared Function GetDisplayMapRect(scr As Screen) As Rectangle
        Dim info = GetMonitorInfo(scr)
        Return New Rectangle(info.Bounds.X, info.Bounds.Y, info.PhysicalWidth, info.PhysicalHeight)
    End Function

    Public Shared Function DisplayMapToDesktopPoint(displayPt As Point) As Point
        Return displayPt
    End Function
End Class
