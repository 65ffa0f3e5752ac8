' Drives the profile editor and its inspector as a user would, through their menus and the dialogs
' they raise, on the running program's shared manager. OpenEditorWithAnEye opens the editor and
' fakes a toolbox drop by calling the protected OnDragDrop through reflection. Every dialog a menu
' click raises must be answered by an AnswerNextDialog armed before that click. ShowDialog blocks
' the click until the dialog closes, and only the timer, ticking inside the dialog's own message
' loop, can press its button. Pump lets queued messages and timers run for a set time so the
' editor can catch up.
Imports System.Reflection

''' <summary>The profile editor and its inspector, opened as the main window's menu opens them.</summary>
Public Class ProfileEditorTests

    ''' <summary>Opens the editor as the menu does and drops the toolbox's Eye on its canvas.</summary>
    Private Shared Function OpenEditorWithAnEye() As ProfileEditorForm
        MouseEyesManager.Instance.ShowProfileEditor()
        Dim editor = MouseEyesManager.Instance.ProfileEditor
        ' DragEventArgs carries screen coordinates, so the client point (20, 40) is converted
        ' first.
        Dim dropAt = editor.PointToScreen(New Point(20, 40))
        Dim drop As New DragEventArgs(New DataObject(DataFormats.StringFormat, "Eye"), 0, dropAt.X, dropAt.Y, DragDropEffects.Copy, DragDropEffects.Copy)
        ' Reflection looks the method up on Form, but Invoke dispatches virtually, so
        ' ProfileEditorForm's override handles the drop.
        GetType(Form).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(editor, {drop})
        Return editor
    End Function

    ''' <summary>The next dialog with this button gets the text typed into its text box and the button clicked.</summary>
    Private Shared Sub AnswerNextDialog(button As String, Optional typed As String = Nothing)
        ' A Windows Forms timer ticks on the UI thread every 100 ms, which includes the message
        ' loop of a modal dialog.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' Looks only at modal forms and at buttons placed directly on
                                   ' them, with the mnemonic ampersand removed so "&No" matches
                                   ' "No". Until such a button exists, the tick returns and the
                                   ' timer keeps waiting.
                                   Dim answer = Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal).
                                       SelectMany(Function(f) f.Controls.OfType(Of Button)()).FirstOrDefault(Function(b) b.Text.Replace("&", "") = button)
                                   If answer Is Nothing Then Return
                                   timer.Dispose()
                                   ' Single() requires exactly one text box beside the button and
                                   ' throws otherwise.
                                   If typed IsNot Nothing Then answer.Parent.Controls.OfType(Of TextBox)().Single().Text = typed
                                   answer.PerformClick()
                               End Sub
        timer.Start()
    End Sub

    Private Shared Sub CloseWithoutSaving(editor As ProfileEditorForm)
        AnswerNextDialog("No")
        editor.mnuClose.PerformClick()
    End Sub

    ''' <summary>
    ''' Runs DoEvents every 10 ms until the time is up, so messages keep flowing while the test
    ''' waits.
    ''' </summary>
    Private Shared Sub Pump(milliseconds As Integer)
        Dim stopAt = DateTime.Now.AddMilliseconds(milliseconds)
        Do While DateTime.Now < stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub TheEditorShowsItsToolboxFollowsTheMouseUndoesADropAndAsksBeforeClosing()
        Program.Start()
        ' The cursor is set before the editor opens, and Pump then gives the editor time to read
        ' it into GlobalMousePosition.
        Cursor.Position = New Point(321, 123)
        Dim editor = OpenEditorWithAnEye()
        Pump(300)

        Assert.Equal(2, editor.toolboxPanel.Controls.Count)
        Assert.Equal(160, editor.CurrentProfile.DesignHeight)
        Assert.Equal(New Point(321, 123), editor.GlobalMousePosition)
        Assert.Single(editor.DrawableControls)
        editor.mnuUndo.PerformClick()
        Assert.Empty(editor.DrawableControls)
        editor.mnuRedo.PerformClick()
        Assert.Single(editor.DrawableControls)

        ' Cancel must keep the editor open; CloseWithoutSaving then answers No, and the form must
        ' be disposed and released by the manager.
        AnswerNextDialog("Cancel")
        editor.mnuClose.PerformClick()
        Assert.True(editor.Visible)
        CloseWithoutSaving(editor)
        Assert.True(editor.IsDisposed)
        Assert.Null(MouseEyesManager.Instance.ProfileEditor)
    End Sub

    <Fact>
    Public Sub AProfileSavedAsIsInTheMainMenuShowsWhenChosenAndLeavesItWhenDeleted()
        Dim mainForm = Program.Start()
        Dim editor = OpenEditorWithAnEye()
        Dim profileFile = Path.Combine(ProfileRegistry.GetUserProfilesRoot(), "Dropped.json")

        ' The name typed into the Save As dialog becomes the file name Dropped.json in the user
        ' profiles folder.
        AnswerNextDialog("OK", "Dropped")
        editor.mnuSaveAs.PerformClick()
        Assert.True(File.Exists(profileFile))
        mainForm.ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Dropped").PerformClick()
        Assert.Equal("Dropped", mainForm.CurrentProfile.Id)
        Assert.Single(mainForm.DrawableControls)

        ' Two timers are armed at once; each waits for its own button text, first Yes on the
        ' confirmation, then OK on the message that follows.
        AnswerNextDialog("Yes")
        AnswerNextDialog("OK")
        editor.mnuDelete.PerformClick()
        Assert.False(File.Exists(profileFile))
        Assert.DoesNotContain(mainForm.ContextMenuStrip.Items.Cast(Of ToolStripItem)(), Function(i) i.Text = "Dropped")
        editor.mnuClose.PerformClick()
        Assert.True(editor.IsDisposed)
    End Sub

    <Fact>
    Public Sub CtrlShiftIShowsTheUndoSnapshotsAndApplyPutsOneBackInTheEditor()
        Program.Start()
        Dim editor = OpenEditorWithAnEye()
        ' ProcessCmdKey is protected, so it is invoked through reflection with an empty message
        ' and Ctrl+Shift+I.
        Dim processCmdKey = GetType(ProfileEditorForm).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance)
        processCmdKey.Invoke(editor, {New Message(), Keys.Control Or Keys.Shift Or Keys.I})
        Dim inspector = Application.OpenForms.OfType(Of ProfileInspectorForm)().Single()

        ' After one drop the undo history holds two snapshots; the oldest is the profile before
        ' the drop, with an empty Controls list.
        Assert.Equal("Undo 2 of 2 Oldest", inspector.lblUndo.Text)
        Assert.Contains("""Controls"": []", inspector.txtUndoProfile.Text)
        ' Copying the oldest snapshot into the current text and applying it, with OK on the
        ' confirmation, must take the editor back to no controls.
        inspector.txtCurrentProfile.Text = inspector.txtUndoProfile.Text
        AnswerNextDialog("OK")
        inspector.btnApplyProfile.PerformClick()
        Assert.Empty(editor.DrawableControls)

        CloseWithoutSaving(editor)
        ' Closing the editor must dispose the inspector as well.
        Assert.True(inspector.IsDisposed)
    End Sub

End Class
