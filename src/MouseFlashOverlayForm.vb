' Shows a borderless, topmost overlay that flashes a ring, then closes. Black is the transparency
' key, so only the ring shows. Ring size follows the caller's larger side (at least 100), and the
' window centers on the given location, else on the calling form's center, else on the cursor.
' Every 100 ms a tick advances the frame and repaints: even frames draw a red ring at the base
' radius, odd frames a yellow one enlarged by the pulse, and the sixth tick closes the form. A
' 200×150 caller gives pen 4, pulse 12, radius 100, margin 8 and a 240-pixel window.
Partial Public Class MouseFlashOverlayForm
    Inherits System.Windows.Forms.Form

    Private flashTimer As System.Windows.Forms.Timer
    Private flashFrameCount As Integer = 0

    Private Const MIN_FLASH_SIZE As Integer = 100
    Private Const TOTAL_FRAMES As Integer = 6

    ' Derived once in constructor
    Private _baseRadius As Integer
    Private _pulse As Integer
    Private _penWidth As Single
    Private _center As Point

    Public Sub New(Optional location As Point = Nothing, Optional callingForm As Form = Nothing)
        InitializeComponent()

        Icon = Utilities.GetAppIcon()

        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.Black
        TransparencyKey = Color.Black
        StartPosition = FormStartPosition.Manual
        TopMost = True

        ' ----------------------------
        ' Derive flash size
        ' ----------------------------
        Dim baseSize As Integer = MIN_FLASH_SIZE

        If callingForm IsNot Nothing AndAlso Not callingForm.IsDisposed Then
            baseSize = Math.Max(baseSize,
                Math.Max(callingForm.Width, callingForm.Height))
        End If

        ' ---- Ring metrics derived from radius ----
        _penWidth = Math.Max(2, Math.Min(12, CInt(baseSize * 0.02)))
        _pulse = Math.Max(6, CInt(baseSize * 0.06))

        _baseRadius = baseSize \ 2

        ' Total extent of ring + pulse + pen (with safety margin)
        Dim margin As Integer = CInt(Math.Ceiling(_penWidth)) + 4

        Dim ringDiameter As Integer =
        (_baseRadius + _pulse) * 2 +
        (margin * 2)

        ' Enforce minimum form size
        Dim formSizeValue As Integer =
        Math.Max(MIN_FLASH_SIZE, ringDiameter)

        Dim formSize As New Size(
        formSizeValue,
        formSizeValue
    )

        Size = formSize


        ' ----------------------------
        ' Position form
        ' ----------------------------
        Dim locationValue As Point

        If location <> Nothing Then
            locationValue = location
        ElseIf callingForm Is Nothing OrElse callingForm.IsDisposed Then
            locationValue = Cursor.Position
        Else
            locationValue = New Point(
            callingForm.Left + callingForm.Width \ 2,
            callingForm.Top + callingForm.Height \ 2)
        End If

        Me.Location = New Point(
        locationValue.X - formSize.Width \ 2,
        locationValue.Y - formSize.Height \ 2)

        ' Center relative to client area
        _center = New Point(ClientSize.Width \ 2, ClientSize.Height \ 2)

        ' ----------------------------
        ' Show & animate
        ' ----------------------------
        Show()
        Activate()
        BringToFront()
        Focus()

        flashTimer = New Timer()
        flashTimer.Interval = MIN_FLASH_SIZE
        AddHandler flashTimer.Tick, AddressOf OnFlashTick
        flashTimer.Start()
    End Sub



    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim flashColor As Color =
        If(flashFrameCount Mod 2 = 0, Color.Red, Color.Yellow)

        Using pen = New Pen(flashColor, _penWidth)

            Dim radius As Integer =
            _baseRadius + If(flashFrameCount Mod 2 = 0, 0, _pulse)

            e.Graphics.DrawEllipse(
            pen,
            _center.X - radius,
            _center.Y - radius,
            radius * 2,
            radius * 2)
        End Using
    End Sub




    Private Sub OnFlashTick(sender As Object, e As EventArgs)
        flashFrameCount += 1
        Invalidate()

        If flashFrameCount >= TOTAL_FRAMES Then
            flashTimer.Stop()
            Close()
        End If
    End Sub
End Class
