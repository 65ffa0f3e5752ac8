' Shows a gauge panel with overall CPU usage and total network throughput. A timer, started once a
' parent form is attached, calls OnSampleTick. That handler reads the system CPU times through
' GetSystemTimes and adds up the IPv4 byte counters of every network interface that is up and not
' loopback. It turns the change since the previous tick into rates and smooths them into
' m_cpuPercent and m_netKbps, then invalidates the parent form. Draw only reads those two fields,
' and Update does nothing. The first tick after construction or ResetSampling only records
' baselines. Double-clicking toggles the bars and can resize a MouseEyesForm host.
Imports System.Drawing.Drawing2D
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

Partial Public Class CpuNetworkGaugeDrawable
    Inherits DrawableControlAbstract

    ' -------------------------------------------------------------------
    ' PInvokes
    ' -------------------------------------------------------------------
    <StructLayout(LayoutKind.Sequential)>
    Private Structure FILETIME
        Public dwLowDateTime As UInteger
        Public dwHighDateTime As UInteger
    End Structure

    <DllImport("kernel32.dll")>
    Private Shared Function GetSystemTimes(ByRef idleTime As FILETIME,
                                           ByRef kernelTime As FILETIME,
                                           ByRef userTime As FILETIME) As Boolean
    End Function

    ''' <summary>
    ''' Joins the two 32-bit halves into one 64-bit count of 100-ns ticks, for example high 1 and
    ''' low 5 give 4294967301.
    ''' </summary>
    Private Shared Function FileTimeToUInt64(ft As FILETIME) As ULong
        Return (CType(ft.dwHighDateTime, ULong) << 32) Or (CType(ft.dwLowDateTime, ULong) And &HFFFFFFFFUL)
    End Function

    ' -------------------------------------------------------------------
    ' Private Members
    ' -------------------------------------------------------------------
    Private ReadOnly m_sampleTimer As Timer
    ''' <summary>
    ''' The setter of RefreshMs clamps this to at least 100 ms.
    ''' </summary>
    Private m_refreshMs As Integer = 1000
    Private m_cpuPercent As Single = 0.0F
    Private m_netKbps As Double = 0.0
    ''' <summary>
    ''' Each new reading counts for 30% and the previous smoothed value for 70%; prev 20 and cur 50
    ''' give 0.3*50 + 0.7*20 = 29.
    ''' </summary>
    Private Const Alpha As Double = 0.3 ' Smoothing factor

    ''' <summary>
    ''' These are the cumulative tick counts from the previous CPU sample; while m_hasPrevCpuSample
    ''' is False they are not used for a delta.
    ''' </summary>
    Private m_lastIdleTicks As ULong = 0
    Private m_lastKernelTicks As ULong = 0
    Private m_lastUserTicks As ULong = 0
    Private m_hasPrevCpuSample As Boolean = False

    ''' <summary>
    ''' These hold the previous byte totals; both being zero means there is no baseline yet.
    ''' m_lastCheck starts at construction time, so the first interval is measured from then.
    ''' </summary>
    Private m_lastSent As Long = 0
    Private m_lastRecv As Long = 0
    Private m_lastCheck As Date = Date.Now

    ' -------------------------------------------------------------------
    ' Styles
    ' -------------------------------------------------------------------
    Public Property BackColorBrush As Brush = New SolidBrush(Color.FromArgb(210, 25, 25, 25))
    Public Property BorderPen As Pen = New Pen(Color.DimGray, 1)
    Public Property CpuBarColor As Color = Color.LimeGreen
    Public Property NetBarColor As Color = Color.DeepSkyBlue
    Public Property TextColor As Color = Color.White
    ''' <summary>
    ''' Draw switches the CPU text to this color at 85% or above.
    ''' </summary>
    Public Property WarningColor As Color = Color.OrangeRed ' Used when CPU >= 85%
    Public Property Title As String = "System"
    Public Property ShowBars As Boolean = True

    ''' <summary>
    ''' These sizes match Draw's layout: with bars, 6 pad + 18 + 16 + 14 + 16 + 14 + 6 bottom = 90;
    ''' without bars, 6 + 18 + 16 + 16 + 6 = 62.
    ''' </summary>
    Private Shared ReadOnly SIZE_WITH_BARS As Size = New Size(220, 90)
    Private Shared ReadOnly SIZE_WITHOUT_BARS As Size = New Size(150, 62)
    Private m_fixedContentHeight As Integer = 90

    Public Property RefreshMs As Integer
        Get
            Return m_refreshMs
        End Get
        Set(value As Integer)
            ' Values below 100 become 100, for example 50 gives 100. A running timer picks up the
            ' new interval at once.
            m_refreshMs = Math.Max(100, value)
            If m_sampleTimer IsNot Nothing Then
                m_sampleTimer.Interval = m_refreshMs
            End If
        End Set
    End Property

    ' -------------------------------------------------------------------
    ' Override Properties
    ' -------------------------------------------------------------------
    Public Overrides ReadOnly Property Description As String
        Get
            Return "CPU & Network Gauge"
        End Get
    End Property

    Public Overrides ReadOnly Property DescriptionLong As String
        Get
            Return "Shows overall CPU utilization (%) and aggregated network throughput (KB/s). Uses its own sampling timer."
        End Get
    End Property

    ' -------------------------------------------------------------------
    ' Override Methods
    ' -------------------------------------------------------------------

    Public Shadows Property ParentForm As ProfileCanvasFormAbstract
        Get
            ' Because the property is Shadows and not an override, this accessor only runs through
            ' a reference typed as this class; assignments through the base type reach
            ' OnParentFormChanged instead, which does the same start and stop.
            Return MyBase.ParentForm
        End Get
        Set(value As ProfileCanvasFormAbstract)
            MyBase.ParentForm = value
            If value IsNot Nothing Then
                m_sampleTimer.Interval = Math.Max(100, RefreshMs)
                m_sampleTimer.Start()
            Else
                m_sampleTimer.Stop()
            End If
        End Set
    End Property
    Public ReadOnly Property FixedContentHeight As Integer
        Get
            Return m_fixedContentHeight
        End Get
    End Property

    ''' <summary>
    ''' The timer gets the current RefreshMs (1000 by default) but is not started here; it starts
    ''' when a parent form is set.
    ''' </summary>
    Public Sub New()
        m_sampleTimer = New Timer() With {
            .Interval = RefreshMs
        }
        AddHandler m_sampleTimer.Tick, AddressOf OnSampleTick
    End Sub

    Public Overrides Sub Update()
        ' No direct update in Update(); handled in sampling tick
    End Sub
    ''' <summary>
    ''' Rows are stacked top-down with fixed advances (18 for the title, 16 per text line, 14 per
    ''' bar). The usable bar width is the width minus 12, for example 208 for a 220-wide gauge.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, showDots As Boolean)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.CompositingMode = CompositingMode.SourceOver
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' Local rectangle based on widget's configured position and size
        Dim rect = New Rectangle(Position, Size)

        g.FillRectangle(BackColorBrush, rect)
        g.DrawRectangle(BorderPen, rect)

        Dim pad = 6 ' Padding for text and bars
        Dim x = rect.Left + pad
        Dim y = rect.Top + pad
        Dim w = rect.Width - (pad * 2) ' Usable width for bars

        Using titleFont = New Font("Segoe UI", 9, FontStyle.Bold),
              valueFont = New Font("Segoe UI", 9, FontStyle.Regular)

            ' Title
            TextRenderer.DrawText(g, Title, titleFont, New Point(x, y), TextColor)
            y += 18

            ' CPU
            Dim cpuText = $"CPU: {m_cpuPercent:F1}%"
            Dim cpuColor = If(m_cpuPercent >= 85.0F, WarningColor, TextColor)
            TextRenderer.DrawText(g, cpuText, valueFont, New Point(x, y), cpuColor)
            y += 16

            If ShowBars Then
                ' CPU Bar
                DrawBar(g, x, y, w, 10, Math.Min(100.0, CDbl(m_cpuPercent)) / 100.0, CpuBarColor)
                y += 14
            End If

            ' Network
            Dim netText = $"Net: {m_netKbps:N1} KB/s"
            TextRenderer.DrawText(g, netText, valueFont, New Point(x, y), TextColor)
            y += 16

            If ShowBars Then
                ' Network Bar
                Dim currentNetBarScale As Double = Math.Min(1.0, m_netKbps / 1024.0) ' Scale to 1 MB/s for full bar
                DrawBar(g, x, y, w, 10, currentNetBarScale, NetBarColor)
                y += 14
            End If

        End Using

        If showDots Then
            ' This small marker sits at the gauge's top-left corner when dots are requested.
            g.FillEllipse(Brushes.Magenta, Position.X + 2, Position.Y + 2, 6, 6)
        End If
    End Sub

    ''' <summary>
    ''' pct is a fraction. The fill width is clamped to the range 0 to w, so with w = 208 and pct =
    ''' 0.5 it is 104, and negative values draw no fill.
    ''' </summary>
    Private Sub DrawBar(g As Graphics, x As Integer, y As Integer, w As Integer, h As Integer,
                    pct As Double, fillColor As Color)
        Dim r = New Rectangle(x, y, w, h)
        Using bgBrush = New SolidBrush(Color.FromArgb(40, Color.LightGray))
            g.FillRectangle(bgBrush, r)
        End Using

        Dim fillW = CInt(Math.Max(0, Math.Min(w, w * pct)))
        If fillW > 0 Then
            Using fillBrush = New SolidBrush(fillColor)
                g.FillRectangle(fillBrush, New Rectangle(x, y, fillW, h))
            End Using
        End If
        Using outline = New Pen(Color.FromArgb(120, Color.Black), 1)
            g.DrawRectangle(outline, r)
        End Using
    End Sub

    Public Function GetPreferredSize() As Size
        Return If(ShowBars, SIZE_WITH_BARS, SIZE_WITHOUT_BARS)
    End Function

    ''' <summary>
    ''' CPU is sampled first, then network. The elapsed time falls back to 0.001 s when it is zero
    ''' or negative, for example after the clock is set back, which avoids dividing by zero.
    ''' </summary>
    Private Sub OnSampleTick(sender As Object, e As EventArgs)
        Try
            SampleCpuUsingGetSystemTimes()

            Dim now As DateTime = Date.Now
            Dim diffSec = (now - m_lastCheck).TotalSeconds
            If diffSec <= 0 Then diffSec = 0.001

            Dim totalSent As Long = 0
            Dim totalRecv As Long = 0
            ' Only interfaces that are up and not loopback are added, so the totals change when
            ' interfaces come up or go down.
            For Each ni In NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = OperationalStatus.Up AndAlso
               ni.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    Dim stats = ni.GetIPv4Statistics()
                    totalSent += stats.BytesSent
                    totalRecv += stats.BytesReceived
                End If
            Next

            ' When the summed totals drop, for example because an interface left the set, the
            ' delta becomes 0 rather than a negative rate.
            Dim dSent = Math.Max(0L, totalSent - m_lastSent)
            Dim dRecv = Math.Max(0L, totalRecv - m_lastRecv)
            ' 2,048,000 bytes in 2 s gives 1,024,000 B/s, which is 1000 KB/s.
            Dim kbps As Double = ((dSent + dRecv) / diffSec) / 1024.0
            ' On the first tick the baselines are zero, so the delta would be everything since the
            ' counters began; smoothing is skipped and only the baselines are stored.
            If m_lastSent > 0 OrElse m_lastRecv > 0 Then
                m_netKbps = (Alpha * kbps) + ((1 - Alpha) * m_netKbps)
            End If

            m_lastSent = totalSent
            m_lastRecv = totalRecv
            m_lastCheck = now

            ' Any exception is written to Trace and swallowed so the timer keeps ticking; an
            ' exception part-way through leaves the old baselines in place.
            ParentForm?.Invalidate()
        Catch ex As Exception
            Trace.WriteLine($"[CPU/NET] OnSampleTick Exception: {ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Kernel time includes idle time, so active time is kernel + user - idle over kernel + user.
    ''' For example idle 600, kernel 800 and user 200 give 400 / 1000 = 40%.
    ''' </summary>
    Private Sub SampleCpuUsingGetSystemTimes()

        Dim idle, kernel, user As FILETIME
        If GetSystemTimes(idle, kernel, user) Then
            Dim idleU = FileTimeToUInt64(idle)
            Dim kernelU = FileTimeToUInt64(kernel)
            Dim userU = FileTimeToUInt64(user)

            If m_hasPrevCpuSample Then
                ' A counter that went backwards would make the unsigned subtraction wrap. In that
                ' case this tick only stores new baselines and produces no value.
                If idleU < m_lastIdleTicks OrElse
               kernelU < m_lastKernelTicks OrElse
               userU < m_lastUserTicks Then
                    m_lastIdleTicks = idleU
                    m_lastKernelTicks = kernelU
                    m_lastUserTicks = userU
                    Return
                End If

                Dim idleDelta = idleU - m_lastIdleTicks
                Dim kernelDelta = kernelU - m_lastKernelTicks
                Dim userDelta = userU - m_lastUserTicks
                Dim sumKU = kernelDelta + userDelta
                Dim activeDelta = sumKU - idleDelta

                Dim cpu As Single = 0.0F
                ' When no time has passed, the raw value stays 0 and is still smoothed in, which
                ' pulls the shown percent down.
                If sumKU > 0 Then cpu = CSng((activeDelta * 100.0) / sumKU)
                m_cpuPercent = Smooth(m_cpuPercent, cpu)
            End If

            m_lastIdleTicks = idleU
            m_lastKernelTicks = kernelU
            m_lastUserTicks = userU
            m_hasPrevCpuSample = True
        End If
    End Sub

    Private Function Smooth(prev As Single, cur As Single) As Single
        Return CSng((Alpha * cur) + ((1 - Alpha) * prev))
    End Function

    ''' <summary>
    ''' With bars, the form becomes 238 wide (220 + 6 + 12) and 102 high (90 + 12). Without bars it
    ''' becomes 168 by 74. The width is never less than 160.
    ''' </summary>
    Public Overrides Sub OnDoubleClick(e As MouseEventArgs)
        ShowBars = Not ShowBars

        If TypeOf ParentForm Is MouseEyesForm Then
            With Me
                Dim sp = .GetPreferredSize()
                .Size = sp

                Dim LeftMargin = 6
                Dim RightMargin = 12
                Dim TopMargin = 6
                Dim bottomMargin = 6
                Dim FormHeight = .Size.Height + TopMargin + bottomMargin
                Dim FormWidth = Math.Max(160, .Size.Width + LeftMargin + RightMargin)
                .Position = New Point(LeftMargin, TopMargin)
                CType(ParentForm, MouseEyesForm).Size = New Size(FormWidth, FormHeight)
                CType(ParentForm, MouseEyesForm).PositionCornerPanels()
            End With
        End If
        ParentForm?.Invalidate()
    End Sub

    ''' <summary>
    ''' RefreshMs is the only setting taken from the definition; zero or negative values keep the
    ''' current interval.
    ''' </summary>
    Public Overrides Sub LoadImage(Optional ctrlDef As ControlDefinition = Nothing)
        If ctrlDef IsNot Nothing AndAlso ctrlDef.RefreshMs > 0 Then RefreshMs = ctrlDef.RefreshMs
    End Sub

    ''' <summary>
    ''' The timer is unhooked and stopped before disposal, so no tick reaches a half-disposed gauge.
    ''' The style brush and pen are disposed and set to Nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                If m_sampleTimer IsNot Nothing Then
                    RemoveHandler m_sampleTimer.Tick, AddressOf OnSampleTick
                    m_sampleTimer.Stop()
                    m_sampleTimer.Dispose()
                End If
                If BackColorBrush IsNot Nothing Then
                    BackColorBrush.Dispose()
                    BackColorBrush = Nothing
                End If
                If BorderPen IsNot Nothing Then
                    BorderPen.Dispose()
                    BorderPen = Nothing
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    ''' <summary>
    ''' The interval is clamped again before starting, in case RefreshMs changed while the gauge was
    ''' detached.
    ''' </summary>
    Protected Overrides Sub OnParentFormChanged(oldForm As ProfileCanvasFormAbstract, newForm As ProfileCanvasFormAbstract)
        If newForm IsNot Nothing Then
            m_sampleTimer.Interval = Math.Max(100, RefreshMs)
            m_sampleTimer.Start()
        Else
            m_sampleTimer.Stop()
        End If
    End Sub
    ''' <summary>
    ''' Clearing the baselines makes the next tick only record new ones, so both readings show zero
    ''' until a later tick.
    ''' </summary>
    Public Sub ResetSampling()
        m_hasPrevCpuSample = False
        m_lastIdleTicks = 0
        m_lastKernelTicks = 0
        m_lastUserTicks = 0
        m_lastSent = 0
        m_lastRecv = 0
        m_lastCheck = Date.Now
        m_cpuPercent = 0.0F
        m_netKbps = 0
    End Sub
End Class
