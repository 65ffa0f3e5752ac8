Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Finds other programs' top-level windows that lie off every screen (MouseMap's red edge bars).
''' </summary>
Public NotInheritable Class ExternalWindowScanner

    <DllImport("user32.dll")> _
    Private Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function
    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const SWP_NOACTIVATE As Integer = &H10

    ''' <summary>A scan is reused for two seconds; Invalidate ends it sooner.</summary>
    Private Const CACHE_MS As Integer = 2000
    Private Shared _cache As IReadOnlyList(Of ExternalHint)
    Private Shared _cacheTick As Integer

    Public Enum EdgeSide
        Left
        Right
        Top
        Bottom
    End Enum

    Public Class ExternalHint
        Public Property Bounds As Rectangle
        Public Property Edge As EdgeSide
        Public Property Title As String
        ''' <summary>The window, for RelocateAll.</summary>
        Friend Property Handle As IntPtr
    End Class

    Public Shared Function ScanIfNeeded() As IReadOnlyList(Of ExternalHint)
        If _cache Is Nothing OrElse Environment.TickCount - _cacheTick >= CACHE_MS Then
            _cache = Scan()
            _cacheTick = Environment.TickCount
        End If
        Return _cache
    End Function

    Public Shared Sub Invalidate()
        _cache = Nothing
    End Sub

    ''' <summary>
    ''' The bounds of the monitor holding the point, or of the nearest one when no monitor does.
    ''' </summary>
    Public Shared Function GetPhysicalMonitorForPoint(pt As Point) As Rectangle
        Return Screen.FromPoint(pt).Bounds
    End Function

    ''' <summary>
    ''' Moves each window just inside the working area of its nearest monitor, keeping its size.
    ''' Example: a 500x300 window at (5000, 0) beside a 1280x1024 monitor goes to (780, 0).
    ''' </summary>
    Public Shared Sub RelocateAll(hints As IEnumerable(Of ExternalHint))
        For Each h In hints
            Dim area = Screen.FromRectangle(h.Bounds).WorkingArea
            Dim x = Math.Max(area.Left, Math.Min(h.Bounds.Left, area.Right - h.Bounds.Width))
            Dim y = Math.Max(area.Top, Math.Min(h.Bounds.Top, area.Bottom - h.Bounds.Height))
            SetWindowPos(h.Handle, IntPtr.Zero, x, y, 0, 0, SWP_NOSIZE Or SWP_NOZORDER Or SWP_NOACTIVATE)
        Next
    End Sub

    ''' <summary>
    ''' Visible, titled, not minimised top-level windows of other processes that touch no screen.
    ''' EnumWindows and GetWindowRect are the ones TaskbarPlacementManager declares.
    ''' </summary>
    Private Shared Function Scan() As IReadOnlyList(Of ExternalHint)
        Dim ownPid = Process.GetCurrentProcess().Id
        Dim hints As New List(Of ExternalHint)()
        TaskbarPlacementManager.EnumWindows(
            Function(hWnd, lParam)
                Dim pid As Integer
                GetWindowThreadProcessId(hWnd, pid)
                Dim len = GetWindowTextLength(hWnd)
                Dim r As TaskbarPlacementManager.RECT
                If pid = ownPid OrElse len = 0 OrElse Not IsWindowVisible(hWnd) OrElse IsIconic(hWnd) OrElse
                    Not TaskbarPlacementManager.GetWindowRect(hWnd, r) Then Return True
                Dim bounds = Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
                If bounds.IsEmpty OrElse Screen.AllScreens.Any(Function(s) s.Bounds.IntersectsWith(bounds)) Then Return True

                Dim sb As New StringBuilder(len + 1)
                GetWindowText(hWnd, sb, sb.Capacity)
                hints.Add(New ExternalHint With {.Bounds = bounds, .Edge = EdgeOf(bounds), .Title = sb.ToString(), .Handle = hWnd})
                Return True
            End Function, IntPtr.Zero)
        Return hints
    End Function

    ''' <summary>
    ''' The side of the nearest monitor that the window lies past, tested Left, Right, Top, Bottom
    ''' in turn as the map's bars are.
    ''' </summary>
    Private Shared Function EdgeOf(win As Rectangle) As EdgeSide
        Dim mon = Screen.FromRectangle(win).Bounds
        If win.Right <= mon.Left Then Return EdgeSide.Left
        If win.Left >= mon.Right Then Return EdgeSide.Right
        If win.Bottom <= mon.Top Then Return EdgeSide.Top
        Return EdgeSide.Bottom
    End Function
End Class
