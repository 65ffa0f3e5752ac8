' Remembers whether a MouseEyesForm was left over the Windows taskbar, and after a display or
' taskbar layout change moves it back onto the taskbar at the same relative position along the
' edge. Per-form state lives in a TaskbarTag kept in the form's Tag, which holds a form id, the
' captured PlacementIntent and a retry counter. CaptureUserPlacementIntent records the intent from
' the form's current bounds. RepairIfInvalidAfterLayoutChange later reads that intent and finds
' the taskbar rectangle for the screen by enumerating top-level taskbar windows. It then
' recomputes a location, and when no taskbar can be found it asks MouseEyesManager for another
' reflow, a limited number of times. "On the taskbar" always means that at least a fixed fraction
' of the form's area is covered by a taskbar rectangle.
Imports System.Runtime.InteropServices
Imports System.Text

Public NotInheritable Class TaskbarPlacementManager

    ''' <summary>
    ''' Callback for EnumWindows; returning True asks the enumeration to continue with the next
    ''' top-level window.
    ''' </summary>
    Friend Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Friend Shared Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Mirrors the Win32 RECT layout, in which Right and Bottom are exclusive edges, so width is
    ''' Right minus Left.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure RECT
        Public Left, Top, Right, Bottom As Integer
    End Structure
    <DllImport("user32.dll", SetLastError:=True)> _
    Friend Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' All members are Shared, so instances are never needed.
    ''' </summary>
    Private Sub New() : End Sub

    ''' <summary>
    ''' Object stored in the form's Tag. InitializeTagWithFormId and SetFormIntent both reuse an
    ''' existing TaskbarTag, so setting one field keeps the other.
    ''' </summary>
    <Serializable>
    Private Class TaskbarTag
        Public Property FormId As Integer
        Public Property Intent As PlacementIntent
        ''' <summary>
        ''' Counts consecutive repairs that found no target taskbar. It is reset to 0 whenever the
        ''' form is confirmed on the taskbar or is moved.
        ''' </summary>
        Public Property RetryCount As Integer = 0
    End Class

    Public Enum PlacementMode
        Free = 0
        OverTaskbar = 1
    End Enum

    Public Enum Edge
        Bottom = 0
        Top = 1
        Left = 2
        Right = 3
    End Enum

    <Serializable>
    Public Class PlacementIntent
        Public Property Mode As PlacementMode = PlacementMode.Free
        Public Property DockEdge As Edge = Edge.Bottom
        ''' <summary>
        ''' Fraction from 0 to 1 of the free span along the screen edge (screen length minus form
        ''' length). Nothing makes the repair centre the form at 0.5.
        ''' </summary>
        Public Property OffsetAlongEdgePercent As Double? = Nothing
    End Class

    ''' <summary>
    ''' With 3, a reflow is scheduled after the first, second and third failed repair; from the
    ''' fourth failure on, none is scheduled.
    ''' </summary>
    Private Const MAX_RETRY_COUNT As Integer = 3
    Private Const TB_TRACE As Boolean = False
    ''' <summary>
    ''' For example, a 100x80 form (8000 px²) needs at least 1200 px² inside the taskbar rectangle
    ''' to count as placed over it.
    ''' </summary>
    Private Const MIN_TASKBAR_OVERLAP_RATIO As Double = 0.15

    Private Shared Sub TBLog(ByVal context As String, ByVal meForm As MouseEyesForm, _
                             ByVal scr As System.Windows.Forms.Screen, _
                             Optional ByVal extra As String = "", _
                             Optional ByVal taskbarRect As Rectangle = Nothing, _
                             Optional ByVal taskbarLabel As String = "")
    End Sub

    ''' <summary>
    ''' Any Tag value that is not a TaskbarTag, including a bare Integer id, is replaced by a new
    ''' tag with no intent.
    ''' </summary>
    Public Shared Sub InitializeTagWithFormId(ByVal meForm As MouseEyesForm, ByVal formId As Integer)
        If meForm Is Nothing Then Exit Sub

        Dim tag As TaskbarTag = Nothing
        If meForm.Tag IsNot Nothing AndAlso TypeOf meForm.Tag Is TaskbarTag Then
            tag = DirectCast(meForm.Tag, TaskbarTag)
        Else
            tag = New TaskbarTag()
        End If

        tag.FormId = formId
        meForm.Tag = tag
    End Sub

    ''' <summary>
    ''' Accepts both a TaskbarTag and a plain Integer in Tag; formId stays 0 whenever False is
    ''' returned.
    ''' </summary>
    Public Shared Function TryGetFormId(ByVal meForm As MouseEyesForm, ByRef formId As Integer) As Boolean
        formId = 0
        If meForm Is Nothing OrElse meForm.Tag Is Nothing Then Return False
        If TypeOf meForm.Tag Is TaskbarTag Then
            formId = DirectCast(meForm.Tag, TaskbarTag).FormId
            Return True
        End If
        If TypeOf meForm.Tag Is Integer Then
            formId = CInt(meForm.Tag)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the stored instance itself, so changes to it alter the form's intent.
    ''' </summary>
    Private Shared Function GetFormIntent(ByVal meForm As MouseEyesForm) As PlacementIntent
        If meForm Is Nothing Then Return Nothing
        If meForm.Tag IsNot Nothing AndAlso TypeOf meForm.Tag Is TaskbarTag Then
            Return DirectCast(meForm.Tag, TaskbarTag).Intent
        End If
        Return Nothing
    End Function

    Private Shared Sub SetFormIntent(ByVal meForm As MouseEyesForm, ByVal intent As PlacementIntent)
        If meForm Is Nothing Then Exit Sub
        Dim tag As TaskbarTag = Nothing
        If meForm.Tag IsNot Nothing AndAlso TypeOf meForm.Tag Is TaskbarTag Then
            tag = DirectCast(meForm.Tag, TaskbarTag)
        Else
            tag = New TaskbarTag()
        End If
        tag.Intent = intent
        meForm.Tag = tag
    End Sub

    Public Shared Function HasTaskbarIntent(ByVal meForm As MouseEyesForm) As Boolean
        Dim intent As PlacementIntent = GetFormIntent(meForm)
        Return (intent IsNot Nothing AndAlso intent.Mode = PlacementMode.OverTaskbar)
    End Function

    ''' <summary>
    ''' Builds a field-by-field copy, so the caller's snapshot is unaffected by later captures or
    ''' repairs on the same form.
    ''' </summary>
    Public Shared Function GetIntentSnapshot(ByVal meForm As MouseEyesForm) As PlacementIntent
        Dim intent As PlacementIntent = GetFormIntent(meForm)
        If intent Is Nothing Then Return Nothing
        Return New PlacementIntent() With {
            .Mode = intent.Mode,
            .DockEdge = intent.DockEdge,
            .OffsetAlongEdgePercent = intent.OffsetAlongEdgePercent
        }
    End Function

    ''' <summary>
    ''' Stores the given snapshot instance, not a copy. Any mode other than OverTaskbar clears the
    ''' intent instead.
    ''' </summary>
    Public Shared Sub ApplyIntentSnapshot(ByVal meForm As MouseEyesForm, ByVal snapshot As PlacementIntent)
        If meForm Is Nothing Then Exit Sub
        If snapshot Is Nothing OrElse snapshot.Mode <> PlacementMode.OverTaskbar Then
            SetFormIntent(meForm, Nothing)
        Else
            SetFormIntent(meForm, snapshot)
        End If
    End Sub

    ''' <summary>
    ''' Every early exit clears the intent, so a form that the user drags off the taskbar, or onto a
    ''' screen without one, stops being restored.
    ''' </summary>
    Public Shared Sub CaptureUserPlacementIntent(ByVal meForm As MouseEyesForm)
        If meForm Is Nothing OrElse meForm.IsDisposed Then Exit Sub

        If Not MouseEyesManager.Instance.AllowedOnTaskbar Then
            SetFormIntent(meForm, Nothing)
            Exit Sub
        End If

        Dim formRect As Rectangle = meForm.Bounds
        Dim scr As Screen = Screen.FromRectangle(formRect)
        Dim taskbarRect As Rectangle = GetTaskbarRectForScreen(scr)
        If taskbarRect.IsEmpty Then
            SetFormIntent(meForm, Nothing)
            Exit Sub
        End If

        Dim interRect As Rectangle = Rectangle.Intersect(formRect, taskbarRect)
        If interRect.IsEmpty Then
            SetFormIntent(meForm, Nothing)
            Exit Sub
        End If

        ' Areas are computed in Long so that width times height cannot overflow Integer.
        Dim interArea As Long = CLng(interRect.Width) * CLng(interRect.Height)
        Dim formArea As Long = CLng(formRect.Width) * CLng(formRect.Height)
        If formArea <= 0 Then
            SetFormIntent(meForm, Nothing)
            Exit Sub
        End If

        ' Example: a 100x80 form whose bottom 20 rows lie on the taskbar gives 2000 / 8000 = 0.25,
        ' which passes the 0.15 threshold.
        Dim overlap As Double = CDbl(interArea) / CDbl(formArea)
        If overlap < MIN_TASKBAR_OVERLAP_RATIO Then
            SetFormIntent(meForm, Nothing)
            Exit Sub
        End If

        ' The edge comes from where the taskbar sits on the screen, not from where the form sits;
        ' the offset is then measured along that edge.
        Dim dockEdge As Edge = DetectEdge(scr, taskbarRect)
        Dim intent As New PlacementIntent() With {
            .Mode = PlacementMode.OverTaskbar,
            .DockEdge = dockEdge,
            .OffsetAlongEdgePercent = ComputeAlongEdgePercent(scr, formRect, dockEdge)
        }
        SetFormIntent(meForm, intent)
    End Sub

    ''' <summary>
    ''' Returns True only when the form's Location was changed, either onto the taskbar or back onto
    ''' the primary screen.
    ''' </summary>
    Public Shared Function RepairIfInvalidAfterLayoutChange(ByVal meForm As MouseEyesForm) As Boolean
        If meForm Is Nothing OrElse meForm.IsDisposed Then Return False

        Dim intent As PlacementIntent = GetFormIntent(meForm)
        If intent Is Nothing OrElse intent.Mode <> PlacementMode.OverTaskbar Then Return False

        Dim formRect As Rectangle = New Rectangle(meForm.Location, meForm.Size)
        Dim scr As Screen = Screen.FromRectangle(formRect)
        Dim tag As TaskbarTag = TryCast(meForm.Tag, TaskbarTag)

        TBLog("Repair enter", meForm, scr)

        ' Returns without touching RetryCount, so a transient state does not use up any of the
        ' retries.
        If IsTaskbarTemporarilyUnavailable(scr) Then
            TBLog("Repair abort: temporary instability", meForm, scr, _
                  String.Format("WorkingEqualsBounds={0} RetryCount={1}", _
                                (scr.WorkingArea = scr.Bounds), If(tag Is Nothing, -1, tag.RetryCount)))
            Return False
        End If

        Dim currentTaskbar As Rectangle = GetTaskbarRectForScreen(scr)
        TBLog("Current taskbar resolved", meForm, scr, _
              String.Format("TaskbarEmpty={0} RetryCount={1}", currentTaskbar.IsEmpty, If(tag Is Nothing, -1, tag.RetryCount)), _
              currentTaskbar, "CurrentTaskbar")

        Dim needsRestore As Boolean = False
        ' A missing taskbar on the current screen still counts as needing a restore, so the target
        ' screen's taskbar is looked up below.
        If Not currentTaskbar.IsEmpty Then
            needsRestore = Not IsOnTaskbar(formRect, currentTaskbar)
        Else
            needsRestore = True
        End If

        TBLog("Intent restore decision", meForm, scr, _
              String.Format("NeedsRestore={0} RetryCount={1}", needsRestore, If(tag Is Nothing, -1, tag.RetryCount)), _
              currentTaskbar, "CurrentTaskbar")

        If Not needsRestore AndAlso tag IsNot Nothing Then tag.RetryCount = 0

        If needsRestore Then
            ' A form visible on no screen at all is sent to the primary screen's taskbar;
            ' otherwise it stays on the screen it mostly overlaps.
            Dim isOffAllScreens As Boolean = IsCompletelyOffAllScreens(formRect)
            Dim targetScreen As Screen = If(isOffAllScreens, Screen.PrimaryScreen, scr)

            Dim targetTaskbar As Rectangle = GetTaskbarRectForScreen(targetScreen)
            TBLog("Target taskbar resolved", meForm, targetScreen, _
                  String.Format("TargetTaskbarEmpty={0} IsOffAllScreens={1} RetryCount={2}", targetTaskbar.IsEmpty, isOffAllScreens, If(tag Is Nothing, -1, tag.RetryCount)), _
                  targetTaskbar, "TargetTaskbar")

            If Not targetTaskbar.IsEmpty Then
                Dim dockEdge As Edge = DetectEdge(targetScreen, targetTaskbar)
                Dim pct As Double = If(intent.OffsetAlongEdgePercent.HasValue, intent.OffsetAlongEdgePercent.Value, 0.5)
                pct = Clamp01(pct)

                ' Example: on a 1920x1080 screen with a bottom taskbar at y 1040 and 40 high, a
                ' 100x80 form with pct 0.5 gets left = round(0.5*1820) = 910. Its top is first
                ' computed as 1040+20-40 = 1020, then capped at 1080-80 = 1000.
                Dim left As Integer, top As Integer
                Select Case dockEdge
                    Case Edge.Bottom, Edge.Top
                        left = ApplyAlongEdgeFromPercent(targetScreen, meForm.Size, dockEdge, pct)
                        top = GetTopForHorizontalTaskbar_MiddlePreferred(targetScreen, targetTaskbar, meForm.Height, dockEdge)
                    Case Edge.Left, Edge.Right
                        top = ApplyAlongEdgeFromPercent(targetScreen, meForm.Size, dockEdge, pct)
                        left = GetLeftForVerticalTaskbar_MiddlePreferred(targetScreen, targetTaskbar, meForm.Width, dockEdge)
                    Case Else
                        left = meForm.Left : top = meForm.Top
                End Select

                ' Clamps to the full screen bounds rather than WorkingArea, because the taskbar
                ' lies outside the working area.
                ClampToBounds(targetScreen.Bounds, meForm.Size, left, top)
                meForm.Location = New Point(left, top)
                If tag IsNot Nothing Then tag.RetryCount = 0

                TBLog("Repair moved to taskbar", meForm, targetScreen, _
                      String.Format("Edge={0} Percent={1:0.000} RetryCount={2}", dockEdge, pct, If(tag Is Nothing, -1, tag.RetryCount)), _
                      targetTaskbar, "TargetTaskbar")

                Return True
            Else
                ' Without a TaskbarTag the counter cannot advance, so no reflow is scheduled.
                Dim willRetry As Boolean = False
                If tag IsNot Nothing Then
                    tag.RetryCount += 1
                    willRetry = (tag.RetryCount <= MAX_RETRY_COUNT)
                End If

                TBLog("Restore skipped: targetTaskbar empty", meForm, targetScreen, _
                      String.Format("WillRetry={0} RetryCount={1}", willRetry, If(tag Is Nothing, -1, tag.RetryCount)), _
                      targetTaskbar, "TargetTaskbar")

                If willRetry Then MouseEyesManager.Instance.ScheduleLayoutReflow()
            End If
        End If

        ' Reached when no restore was needed or the restore found no taskbar. It uses the original
        ' rectangle and pulls a mostly hidden form onto the primary screen.
        If Not IsDisplayableEnough(formRect) Then
            Dim primary As Screen = Screen.PrimaryScreen
            Dim left As Integer = formRect.Left
            Dim top As Integer = formRect.Top
            ClampToBounds(primary.Bounds, meForm.Size, left, top)
            meForm.Location = New Point(left, top)
            If tag IsNot Nothing Then tag.RetryCount = 0
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when at least half of the form's area lies on a single screen, using integer halving
    ''' (an 8001 px² form needs 4000). Full bounds are counted when the form may sit on the taskbar
    ''' while topmost; otherwise only working areas count. A zero-area form counts as displayable.
    ''' </summary>
    Private Shared Function IsDisplayableEnough(ByVal formRect As Rectangle) As Boolean
        Dim onTaskBar As Boolean = (MouseEyesManager.Instance.AllowedOnTaskbar AndAlso MouseEyesManager.Instance.AlwaysOnTop)
        Dim totalArea As Long = CLng(formRect.Width) * CLng(formRect.Height)
        If totalArea <= 0 Then Return True

        For Each sc As Screen In Screen.AllScreens
            Dim inter As Rectangle = If(onTaskBar, Rectangle.Intersect(sc.Bounds, formRect), _
                                        Rectangle.Intersect(sc.WorkingArea, formRect))
            Dim interArea As Long = CLng(inter.Width) * CLng(inter.Height)
            If interArea >= totalArea \ 2 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True only when the form's rectangle intersects no screen's bounds at all.
    ''' </summary>
    Private Shared Function IsCompletelyOffAllScreens(ByVal formRect As Rectangle) As Boolean
        For Each sc As Screen In Screen.AllScreens
            Dim inter As Rectangle = Rectangle.Intersect(sc.Bounds, formRect)
            If Not inter.IsEmpty Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The near edges are clamped before the far edges, so a form larger than the bounds ends up
    ''' aligned to the right or bottom and sticks out on the left or top.
    ''' </summary>
    Private Shared Sub ClampToBounds(ByVal bounds As Rectangle, ByVal size As Size, ByRef left As Integer, ByRef top As Integer)
        If left < bounds.Left Then left = bounds.Left
        If top < bounds.Top Then top = bounds.Top
        If left + size.Width > bounds.Right Then left = bounds.Right - size.Width
        If top + size.Height > bounds.Bottom Then top = bounds.Bottom - size.Height
    End Sub

    ''' <summary>
    ''' Centres the form vertically on the taskbar band. For a bottom taskbar the form may not go
    ''' below the taskbar's bottom or above the screen top; for a top taskbar it may not go above
    ''' the taskbar's top or below the screen bottom. When the limits conflict, the minimum wins
    ''' because it is tested first.
    ''' </summary>
    Private Shared Function GetTopForHorizontalTaskbar_MiddlePreferred( _
        ByVal scr As Screen, ByVal tb As Rectangle, ByVal formHeight As Integer, ByVal edge As Edge) As Integer
        Dim desiredTop As Integer = tb.Top + (tb.Height \ 2) - (formHeight \ 2)
        Dim minTop As Integer, maxTop As Integer

        If edge = Edge.Bottom Then
            minTop = scr.Bounds.Top : maxTop = tb.Bottom - formHeight
        Else
            minTop = tb.Top : maxTop = scr.Bounds.Bottom - formHeight
        End If

        If desiredTop < minTop Then Return minTop
        If desiredTop > maxTop Then Return maxTop
        Return desiredTop
    End Function

    ''' <summary>
    ''' Horizontal counterpart of the method above: it centres the form on a vertical taskbar and
    ''' keeps it within the taskbar's outer edge and the opposite screen edge.
    ''' </summary>
    Private Shared Function GetLeftForVerticalTaskbar_MiddlePreferred( _
        ByVal scr As Screen, ByVal tb As Rectangle, ByVal formWidth As Integer, ByVal edge As Edge) As Integer

        Dim desiredLeft As Integer = tb.Left + (tb.Width \ 2) - (formWidth \ 2)
        Dim minLeft As Integer, maxLeft As Integer

        If edge = Edge.Left Then
            minLeft = tb.Left : maxLeft = scr.Bounds.Right - formWidth
        Else
            minLeft = scr.Bounds.Left : maxLeft = tb.Right - formWidth
        End If

        If desiredLeft < minLeft Then Return minLeft
        If desiredLeft > maxLeft Then Return maxLeft
        Return desiredLeft
    End Function

    Private Shared Function Clamp01(ByVal v As Double) As Double
        If v < 0 Then Return 0
        If v > 1 Then Return 1
        Return v
    End Function

    ''' <summary>
    ''' Inverse of ApplyAlongEdgeFromPercent. Example: on a 1920-wide screen, a 100-wide form at
    ''' left 910 gives 910 / 1820 = 0.5. The span floor of 1 prevents division by zero when the form
    ''' is as wide as the screen.
    ''' </summary>
    Private Shared Function ComputeAlongEdgePercent( _
        ByVal scr As Screen, ByVal formRect As Rectangle, ByVal edge As Edge) As Double

        Dim b As Rectangle = scr.Bounds
        Select Case edge
            Case Edge.Bottom, Edge.Top
                Dim span As Integer = Math.Max(1, b.Width - formRect.Width)
                Return Clamp01(CDbl(formRect.Left - b.Left) / CDbl(span))
            Case Edge.Left, Edge.Right
                Dim span As Integer = Math.Max(1, b.Height - formRect.Height)
                Return Clamp01(CDbl(formRect.Top - b.Top) / CDbl(span))
            Case Else
                Return 0.5
        End Select
    End Function

    ''' <summary>
    ''' Maps the fraction back to a coordinate. Example: 0.25 on a 1920-wide screen with a 100-wide
    ''' form gives b.Left + 455. The span floor of 0 puts an oversized form at the screen's left or
    ''' top edge.
    ''' </summary>
    Private Shared Function ApplyAlongEdgeFromPercent( _
        ByVal scr As Screen, ByVal formSize As Size, ByVal edge As Edge, ByVal percent As Double) As Integer

        Dim b As Rectangle = scr.Bounds
        percent = Clamp01(percent)

        Select Case edge
            Case Edge.Bottom, Edge.Top
                Dim span As Integer = Math.Max(0, b.Width - formSize.Width)
                Return b.Left + CInt(Math.Round(percent * span))
            Case Edge.Left, Edge.Right
                Dim span As Integer = Math.Max(0, b.Height - formSize.Height)
                Return b.Top + CInt(Math.Round(percent * span))
            Case Else
                Return b.Left
        End Select
    End Function

    ''' <summary>
    ''' Collects the rectangles of the primary (Shell_TrayWnd) and secondary
    ''' (Shell_SecondaryTrayWnd) taskbar windows among the top-level windows. Windows with zero
    ''' width or height are skipped. The lambda is only used during the synchronous EnumWindows
    ''' call.
    ''' </summary>
    Private Shared Function GetAllTaskbarRects() As List(Of Rectangle)
        Dim list As New List(Of Rectangle)
        EnumWindows(Function(hWnd, lParam)
                        ' Class names longer than the buffer are truncated and then fail the
                        ' comparison below.
                        Dim sb As New StringBuilder(256)
                        If GetClassName(hWnd, sb, sb.Capacity) > 0 Then
                            Dim cls As String = sb.ToString()
                            If String.Equals(cls, "Shell_TrayWnd", StringComparison.OrdinalIgnoreCase) _
                               OrElse String.Equals(cls, "Shell_SecondaryTrayWnd", StringComparison.OrdinalIgnoreCase) Then
                                Dim r As RECT
                                If GetWindowRect(hWnd, r) Then
                                    Dim w As Integer = Math.Max(0, r.Right - r.Left)
                                    Dim h As Integer = Math.Max(0, r.Bottom - r.Top)
                                    If w > 0 AndAlso h > 0 Then
                                        list.Add(New Rectangle(r.Left, r.Top, w, h))
                                    End If
                                End If
                            End If
                        End If
                        ' Always continues, so every top-level window is examined.
                        Return True
                    End Function, IntPtr.Zero)
        Return list
    End Function

    ''' <summary>
    ''' Enumerates windows on every call and picks the taskbar with the largest overlap with this
    ''' screen. On a tie the first one found is kept, and the result is Empty when none overlaps the
    ''' screen.
    ''' </summary>
    Private Shared Function GetTaskbarRectForScreen(ByVal scr As Screen) As Rectangle
        Dim all As List(Of Rectangle) = GetAllTaskbarRects()
        If all.Count = 0 Then Return Rectangle.Empty

        Dim bestr As Rectangle = Rectangle.Empty
        Dim bestArea As Long = 0
        For Each r As Rectangle In all
            Dim inter As Rectangle = Rectangle.Intersect(r, scr.Bounds)
            If Not inter.IsEmpty Then
                Dim area As Long = CLng(inter.Width) * CLng(inter.Height)
                If area > bestArea Then
                    bestArea = area
                    bestr = r
                End If
            End If
        Next

        If bestArea <= 0 Then Return Rectangle.Empty
        Return bestr
    End Function

    ''' <summary>
    ''' Compares each taskbar side with the matching screen side and picks the closest. Ties are
    ''' resolved in the order Bottom, Top, Left, Right. For example, a full-width bottom bar has
    ''' dBottom, dLeft and dRight all equal to 0, and Bottom is chosen.
    ''' </summary>
    Private Shared Function DetectEdge(ByVal scr As Screen, ByVal taskbarRect As Rectangle) As Edge
        If taskbarRect.IsEmpty Then Return Edge.Bottom

        Dim b As Rectangle = scr.Bounds
        Dim dTop As Integer = Math.Abs(taskbarRect.Top - b.Top)
        Dim dBottom As Integer = Math.Abs(taskbarRect.Bottom - b.Bottom)
        Dim dLeft As Integer = Math.Abs(taskbarRect.Left - b.Left)
        Dim dRight As Integer = Math.Abs(taskbarRect.Right - b.Right)

        Dim minVal As Integer = Math.Min(Math.Min(dTop, dBottom), Math.Min(dLeft, dRight))

        If minVal = dBottom Then Return Edge.Bottom
        If minVal = dTop Then Return Edge.Top
        If minVal = dLeft Then Return Edge.Left
        Return Edge.Right
    End Function

    ''' <summary>
    ''' Same threshold test as in CaptureUserPlacementIntent, so capture and repair agree on what
    ''' counts as on the taskbar.
    ''' </summary>
    Private Shared Function IsOnTaskbar(ByVal formRect As Rectangle, ByVal taskbarRect As Rectangle) As Boolean
        If taskbarRect.IsEmpty Then Return False
        Dim inter As Rectangle = Rectangle.Intersect(formRect, taskbarRect)
        If inter.IsEmpty Then Return False

        Dim interArea As Long = CLng(inter.Width) * CLng(inter.Height)
        Dim formArea As Long = CLng(formRect.Width) * CLng(formRect.Height)
        If formArea <= 0 Then Return False
        Dim ratio As Double = CDbl(interArea) / CDbl(formArea)
        Return (ratio >= MIN_TASKBAR_OVERLAP_RATIO)
    End Function

    ''' <summary>
    ''' Returns the covered fraction and reports both areas. formArea is set even when 0 is returned
    ''' early; interArea stays 0 in that case.
    ''' </summary>
    Private Shared Function ComputeOverlapRatio(ByVal formRect As Rectangle, ByVal taskbarRect As Rectangle, ByRef interArea As Long, ByRef formArea As Long) As Double
        interArea = 0 : formArea = CLng(formRect.Width) * CLng(formRect.Height)
        If formArea <= 0 Then Return 0.0
        If taskbarRect.IsEmpty Then Return 0.0
        Dim inter As Rectangle = Rectangle.Intersect(formRect, taskbarRect)
        If inter.IsEmpty Then Return 0.0
        interArea = CLng(inter.Width) * CLng(inter.Height)
        Return CDbl(interArea) / CDbl(formArea)
    End Function

    Private Shared Function GetTag(ByVal meForm As MouseEyesForm) As TaskbarTag
        If meForm Is Nothing Then Return Nothing
        If TypeOf meForm.Tag Is TaskbarTag Then Return DirectCast(meForm.Tag, TaskbarTag)
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears the counter only when the form carries a TaskbarTag.
    ''' </summary>
    Private Shared Sub ResetRetry(ByVal meForm As MouseEyesForm)
        Dim tag As TaskbarTag = GetTag(meForm)
        If tag IsNot Nothing Then tag.RetryCount = 0
    End Sub

    ''' <summary>
    ''' Increments first and then compares, so it returns True for the first MAX_RETRY_COUNT calls
    ''' since the last reset and False afterwards.
    ''' </summary>
    Private Shared Function ShouldRetry(ByVal meForm As MouseEyesForm) As Boolean
        Dim tag As TaskbarTag = GetTag(meForm)
        If tag Is Nothing Then Return False
        tag.RetryCount += 1
        Return (tag.RetryCount <= MAX_RETRY_COUNT)
    End Function

    ''' <summary>
    ''' Treated as temporary only when the screen reserves no working-area space and no taskbar
    ''' window exists at all. If any taskbar window is found, the result is False even when the
    ''' working area equals the bounds.
    ''' </summary>
    Private Shared Function IsTaskbarTemporarilyUnavailable(ByVal scr As Screen) As Boolean
        If scr.WorkingArea = scr.Bounds Then
            Dim list As List(Of Rectangle) = GetAllTaskbarRects()
            If list Is Nothing OrElse list.Count = 0 Then Return True
        End If
        Return False
    End Function
End Class
