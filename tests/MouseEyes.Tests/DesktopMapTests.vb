''' <summary>The MouseMap profile: the dot at the mouse, the jump, the bars for off-screen windows.</summary>
Public Class DesktopMapTests

    Public Sub New()
        Assert.NotNull(Started.MainForm)
    End Sub

    ''' <summary>A second eyes window switched to MouseMap from its menu, closed by the caller.</summary>
    Private Shared Function OpenMapWindow() As MouseEyesForm
        Dim form As New MouseEyesForm(New Size(300, 150), Point.Empty)
        form.Show()
        form.ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "MouseMap").PerformClick()
        Return form
    End Function

    ''' <summary>
    ''' Draws the control onto a white bitmap of exactly the control's size, so bitmap pixel
    ''' coordinates are the same coordinates the tests later pass to OnDoubleClick; the caller
    ''' disposes the bitmap.
    ''' </summary>
    Private Shared Function Render(map As DrawableControlAbstract) As Bitmap
        Dim bmp As New Bitmap(map.Size.Width, map.Size.Height)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            map.Draw(g, False)
        End Using
        Return bmp
    End Function

    <Fact>
    Public Sub TheDotFollowsTheMouseAndADoubleClickOnItJumpsTheCursorThere()
        Dim form = OpenMapWindow()
        Try
            Dim map = form.DrawableControls.Single()
            ' Feeds the mouse position straight to the timer handler instead of moving the real
            ' cursor, so the map places its dot for (900, 700).
            form.MouseTimerTick(New Point(900, 700))

            ' The dot is the only dark spot whose four neighbours are dark too (the outlines are 1 px).
            Dim dot As Point
            Using bmp = Render(map)
                ' A pixel counts as dark below brightness 0.1. The ranges run from 1 to Width-2
                ' and Height-2 so the neighbour checks never read outside the bitmap. The x range
                ' is outer, so First() returns the leftmost, then topmost, match and throws if
                ' there is none.
                Dim dark = Function(x As Integer, y As Integer) bmp.GetPixel(x, y).GetBrightness() < 0.1
                dot = (From x In Enumerable.Range(1, bmp.Width - 2), y In Enumerable.Range(1, bmp.Height - 2)
                       Where dark(x, y) AndAlso dark(x - 1, y) AndAlso dark(x + 1, y) AndAlso dark(x, y - 1) AndAlso dark(x, y + 1)
                       Select New Point(x, y)).First()
            End Using
            map.OnDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, dot.X, dot.Y, 0))

            ' The bounds let the cursor land anywhere from 880 to 920 across and from 680 to 720
            ' down, not exactly on the fed point.
            Assert.InRange(Cursor.Position.X, 900 - 20, 900 + 20)
            Assert.InRange(Cursor.Position.Y, 700 - 20, 700 + 20)
        Finally
            ' Closing in Finally keeps a failed assertion from leaving this extra window open for
            ' the following tests, which share the same manager.
            MouseEyesManager.Instance.RequestCloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub AnotherProgramsWindowOffTheScreenGivesABarThatBringsItBack()
        Dim form = OpenMapWindow()
        ' This program's own window, placed at x 5000; the assertion on the scan expects it not to
        ' be listed.
        Dim own As New Form With {.Text = "Own far window", .StartPosition = FormStartPosition.Manual, .Location = New Point(5000, 0)}
        ' Another process's window titled "Faraway" at 5000,0; Kill in Finally ends it, and Using
        ' then disposes the Process object.
        Using xterm = Process.Start("xterm", "-geometry 40x5+5000+0 -title Faraway")
            Try
                own.Show()
                ' Gives both windows time to appear before the cached scan is dropped and taken
                ' again.
                Threading.Thread.Sleep(1500)
                ExternalWindowScanner.Invalidate()
                Dim map = form.DrawableControls.Single()
                form.MouseTimerTick(Cursor.Position)

                Dim hints = ExternalWindowScanner.ScanIfNeeded()
                ' Without another Invalidate, a second call must hand back the very same cached
                ' list.
                Assert.Same(hints, ExternalWindowScanner.ScanIfNeeded())
                Assert.Contains(hints, Function(h) h.Title = "Faraway" AndAlso h.Edge = ExternalWindowScanner.EdgeSide.Right)
                Assert.DoesNotContain(hints, Function(h) h.Title = own.Text)
                Using bmp = Render(map)
                    ' A pixel 3 from the right edge at half height must be strongly red (R over
                    ' 200, G under 60), the right-edge bar for the far window.
                    Dim bar = bmp.GetPixel(map.Size.Width - 3, map.Size.Height \ 2)
                    Assert.True(bar.R > 200 AndAlso bar.G < 60, $"the right edge is {bar}, not red")
                End Using

                ' Double-clicking that bar must bring the window back on screen: the next scan no
                ' longer lists it, and the process still running shows it was moved, not closed.
                map.OnDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, map.Size.Width - 3, map.Size.Height \ 2, 0))

                Assert.DoesNotContain(ExternalWindowScanner.ScanIfNeeded(), Function(h) h.Title = "Faraway")
                Assert.False(xterm.HasExited)
            Finally
                xterm.Kill()
                own.Dispose()
                MouseEyesManager.Instance.RequestCloseForm(form)
            End Try
        End Using
    End Sub

End Class
