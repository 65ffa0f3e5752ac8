' Displays snapshots from a profile editor's undo and redo stacks as indented JSON, and sends an
' edited profile back to that editor. UpdateDebugger copies both stacks into lists, sets the
' ranges of the two numeric selectors, and fills the undo, redo and current-profile boxes. After
' that, the selectors' ValueChanged handlers redisplay whichever entry is picked. Each displayed
' entry passes through FormatStackEntryDisplay, which round-trips it through EyeProfileStructure.
' The apply button parses the current-profile box, keeps the editor's identity fields, and calls
' the editor to load the profile, mark unsaved changes and record an undo step.
Imports System.Text.Json

Public Class ProfileInspectorForm
    ''' <summary>
    ''' Snapshots are kept in the order Stack.ToList yields them, top of the stack first, so index 0
    ''' is the most recently pushed entry.
    ''' </summary>
    Private _undoStackList As New List(Of String)
    Private _redoStackList As New List(Of String)
    Private _currentProfile As EyeProfileStructure
    ''' <summary>
    ''' The editor passed to the constructor; the apply button calls back into it.
    ''' </summary>
    Private _ProfileEditor As ProfileEditorForm
    Private _undoIndex As Integer = 0
    Public Sub New(editor As ProfileEditorForm)
        InitializeComponent()
        Me.Icon = Utilities.GetAppIcon()
        _ProfileEditor = editor
    End Sub

    ''' <summary>
    ''' Refreshes the whole form from the editor's stacks. They are copied into lists, so later
    ''' pushes onto the stacks are not seen until the next call.
    ''' </summary>
    Public Sub UpdateDebugger(
    currentProfile As EyeProfileStructure,
    undoStack As Stack(Of String),
    redoStackList As Stack(Of String)
)
        ' The lists are replaced before any selector property is set, because changing Minimum,
        ' Maximum or Value can raise ValueChanged, and those handlers read these lists.
        _undoStackList = undoStack.ToList()
        _redoStackList = redoStackList.ToList()

        ' === UNDO STACK ===
        Dim undoCount = _undoStackList.Count
        ' With no entries the selector is pinned to a 1..1 range so it cannot move, and the label
        ' and boxes are cleared directly.
        If undoCount = 0 Then
            lblUndo.Text = "Undo 0 of 0"
            numUndoIndex.Minimum = 1
            numUndoIndex.Maximum = 1
            numUndoIndex.Value = 1
            txtUndoProfile.Text = ""
            txtCurrentProfile.Text = ""
        Else
            numUndoIndex.Minimum = 1
            numUndoIndex.Maximum = undoCount
            If undoCount > 1 Then
                ' Selection starts at 2 when there are at least two entries, so the undo box shows
                ' the snapshot below the top one, which the current-profile box shows. For
                ' example, with three entries, value 2 maps to index 1, one step back.
                numUndoIndex.Value = 2
            Else
                numUndoIndex.Value = 1
            End If
            ' Clamp value for safety
            If numUndoIndex.Value < numUndoIndex.Minimum Then
                numUndoIndex.Value = numUndoIndex.Minimum
            ElseIf numUndoIndex.Value > numUndoIndex.Maximum Then
                numUndoIndex.Value = numUndoIndex.Maximum
            End If


            ' ValueChanged fires only if Value actually changed, so the display and label are also
            ' set explicitly here. SetUndoLabel adds the Current/Oldest suffix that the handler's
            ' label lacks.
            SetUndoLabel() ' Sets "Undo X of Y"
            ShowSelectedUndoProfile(currentProfile) ' Just shows the currently selected profile
            SetUndoLabel() ' Update label to show current value

        End If

        ' === REDO STACK ===
        Dim redoCount = _redoStackList.Count
        If redoCount = 0 Then
            lblRedo.Text = "Redo 0 of 0"
            numRedoIndex.Minimum = 1
            numRedoIndex.Maximum = 1
            numRedoIndex.Value = 1
            txtRedoProfile.Text = ""
        Else
            numRedoIndex.Minimum = 1
            numRedoIndex.Maximum = redoCount
            ' Redo starts at 1, meaning index 0, the top of the redo stack.
            numRedoIndex.Value = 1
            ' Clamp value for safety
            If numRedoIndex.Value < numRedoIndex.Minimum Then
                numRedoIndex.Value = numRedoIndex.Minimum
            ElseIf numRedoIndex.Value > numRedoIndex.Maximum Then
                numRedoIndex.Value = numRedoIndex.Maximum
            End If

            SetRedoLabel() ' Sets "Redo X of Y"
            ShowSelectedRedoProfile() ' Just shows the currently selected profile
            SetRedoLabel() ' Update label to show current value
        End If

        ' === CURRENT PROFILE ===
        ShowCurrentProfile(currentProfile)
    End Sub
    Private Sub ShowSelectedRedoProfile()
        ' Handles show only (no chasing current profile/index)
        If _redoStackList.Count = 0 OrElse numRedoIndex.Value = 0 Then
            txtRedoProfile.Text = "(No Redo profiles)"
            Return
        End If

        ' The selector is 1-based, so value 1 maps to list index 0, the top of the stack.
        Dim idx = CInt(numRedoIndex.Value) - 1
        If idx >= 0 AndAlso idx < _redoStackList.Count Then
            txtRedoProfile.Text = FormatStackEntryDisplay(_redoStackList(idx))
        End If
    End Sub
    Private Sub SetRedoLabel()
        lblRedo.Text = $"Redo {numRedoIndex.Value} of {_redoStackList.Count}"
    End Sub
    ''' <summary>
    ''' The box shows the top undo snapshot, not the passed object; the parameter is only checked
    ''' for Nothing. If either is missing, a placeholder is shown instead.
    ''' </summary>
    Private Sub ShowCurrentProfile(currentProfile As EyeProfileStructure)
        ' Print the current profile JSON
        If currentProfile Is Nothing Then
            txtCurrentProfile.Text = "(No current profile)"
            Return
        End If
        If _undoStackList.Count = 0 Then
            txtCurrentProfile.Text = "(No current profile)"
            Return
        End If

        txtCurrentProfile.Text = FormatStackEntryDisplay(_undoStackList(0))
    End Sub

    Private Sub ShowSelectedUndoProfile(currentProfile As EyeProfileStructure)
        If _undoStackList.Count = 0 OrElse numUndoIndex.Value = 0 Then
            txtUndoProfile.Text = "(No Undo profiles)"
            Return
        End If

        Dim idx = CInt(numUndoIndex.Value) - 1
        If idx >= 0 AndAlso idx < _undoStackList.Count Then
            txtUndoProfile.Text = FormatStackEntryDisplay(_undoStackList(idx))
        End If

    End Sub
    ''' <summary>
    ''' Runs on both user and programmatic changes. It re-renders the chosen entry and writes a
    ''' plain label without the Current/Oldest suffix.
    ''' </summary>
    Private Sub numUndoIndex_ValueChanged(sender As Object, e As EventArgs) Handles numUndoIndex.ValueChanged
        If _undoStackList.Count = 0 OrElse numUndoIndex.Value = 0 Then
            txtUndoProfile.Text = "(No Undo profiles)"
            lblUndo.Text = "Undo 0 of 0"
            Return
        End If

        Dim idx = CInt(numUndoIndex.Value) - 1

        ' An out-of-range index still gets a numbered label, but the box shows a placeholder.
        If idx < 0 OrElse idx >= _undoStackList.Count Then
            txtUndoProfile.Text = "(No Undo profiles)"
            lblUndo.Text = $"Undo {numUndoIndex.Value} of {_undoStackList.Count}"
            Return
        End If

        txtUndoProfile.Text = FormatStackEntryDisplay(_undoStackList(idx))
        lblUndo.Text = $"Undo {numUndoIndex.Value} of {_undoStackList.Count}"
    End Sub

    Private Sub numRedoIndex_ValueChanged(sender As Object, e As EventArgs) Handles numRedoIndex.ValueChanged
        If _redoStackList.Count = 0 OrElse numRedoIndex.Value = 0 Then
            txtRedoProfile.Text = "(No Redo profiles)"
            lblRedo.Text = "Redo 0 of 0"
            Return
        End If

        Dim idx = CInt(numRedoIndex.Value) - 1

        If idx < 0 OrElse idx >= _redoStackList.Count Then
            txtRedoProfile.Text = "(No Redo profiles)"
            lblRedo.Text = $"Redo {numRedoIndex.Value} of {_redoStackList.Count}"
            Return
        End If

        txtRedoProfile.Text = FormatStackEntryDisplay(_redoStackList(idx))
        lblRedo.Text = $"Redo {numRedoIndex.Value} of {_redoStackList.Count}"
    End Sub
    ''' <summary>
    ''' Despite its name, this also writes the undo box when the list is empty or the index is out
    ''' of range.
    ''' </summary>
    Private Sub SetUndoLabel()

        Dim undoCount = _undoStackList.Count
        If undoCount = 0 Then
            txtUndoProfile.Text = "(Undo stack is empty)"
            lblUndo.Text = "Undo 0 of 0"
            Return
        End If

        ' Calculate what the user wants to see next
        Dim idx = undoCount - CInt(numUndoIndex.Value)
        ' The count minus value is only a bounds check. For a value in 1..count it lies in
        ' 0..count-1; for example, count 4 and value 4 give 0.
        If idx < 0 OrElse idx >= undoCount Then
            txtUndoProfile.Text = "(Index out of range)"
            Return
        End If

        ' Update the label to reflect the selected Undo state
        Dim label = $"Undo {numUndoIndex.Value} of {undoCount}"
        ' With a single entry, value 1 is both first and last; this test comes first, so "
        ' Current" wins.
        If numUndoIndex.Value = 1 Then
            label &= " Current"
        ElseIf numUndoIndex.Value = undoCount Then
            label &= " Oldest"
        End If
        lblUndo.Text = label
    End Sub

    ' ---- Format DTO Entries (and keep fallback) ----
    Private Function FormatStackEntryDisplay(profileJson As String) As String
        ' A null or empty string gets its own placeholder, before any parsing is attempted.
        If String.IsNullOrEmpty(profileJson) Then Return "(No profile entry)"


        ' Try to display as DTO
        Dim profile As EyeProfileStructure
        Dim formattedJson As String = ""
        Try
            ' The round trip through EyeProfileStructure keeps only what that type maps and
            ' re-emits it indented, using default case-sensitive options. Any exception, including
            ' malformed JSON, becomes a placeholder instead of propagating.
            profile = JsonSerializer.Deserialize(Of EyeProfileStructure)(profileJson)
            formattedJson = JsonSerializer.Serialize(profile, New JsonSerializerOptions With {.WriteIndented = True})
        Catch ex As Exception
            ' Fallback: report invalid JSON
            formattedJson = "(Invalid profile JSON)"
        End Try
        Return formattedJson
    End Function

    ''' <summary>
    ''' Formats through JsonDocument without a target type, so every property is kept. If parsing
    ''' fails, the input is returned unchanged.
    ''' </summary>
    Private Function PrettyPrintJson(json As String) As String
        Try
            Dim doc = JsonDocument.Parse(json)
            Dim options = New JsonSerializerOptions With {.WriteIndented = True}
            Return JsonSerializer.Serialize(doc.RootElement, options)
        Catch ex As Exception
            Return json ' If parsing fails, print raw
        End Try
    End Function

    ''' <summary>
    ''' Parses the text in the current-profile box and pushes it into the editor as the working
    ''' profile.
    ''' </summary>
    Private Sub btnApplyProfile_Click(sender As Object, e As EventArgs) Handles btnApplyProfile.Click
        ' 1. Get the profile JSON string from the UI
        Dim profileJson = txtCurrentProfile.Text

        ' 2. Try to deserialize it to an EyeProfileStructure
        Dim newProfile As EyeProfileStructure = Nothing

        Try
            ' Case-insensitive names and string enum values let hand-edited text parse even if its
            ' casing or enum spelling differs from what the display produced.
            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
            options.Converters.Add(New Text.Json.Serialization.JsonStringEnumConverter())
            newProfile = JsonSerializer.Deserialize(Of EyeProfileStructure)(profileJson, options)
        Catch ex As Exception
            MessageBox.Show("Invalid profile JSON: " & ex.Message, "Apply Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Deserialize returns Nothing for the JSON literal null without throwing, hence this
        ' separate check.
        If newProfile Is Nothing Then
            MessageBox.Show("Profile could not be parsed.", "Apply Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim currentProfile = _ProfileEditor.CurrentProfile

        ' 3. Preserve identity: If the DTO lacks Name/Id/IsCustom, fill from UI/current
        If String.IsNullOrWhiteSpace(newProfile.Name) Then newProfile.Name = currentProfile?.Name
        ' Name and Id are taken from the editor's profile only when the parsed text leaves them
        ' blank.
        If String.IsNullOrWhiteSpace(newProfile.Id) Then newProfile.Id = currentProfile?.Id
        ' IsCustom is always overwritten from the editor's profile, so any edit to it in the text
        ' is discarded.
        newProfile.IsCustom = currentProfile?.IsCustom

        ' 4. Apply the profile to the editor (handles name box and loading UI)
        If _ProfileEditor IsNot Nothing AndAlso Not _ProfileEditor.IsDisposed Then
            ' The editor loads the profile first; only then are unsaved changes marked and the
            ' undo step recorded.
            _ProfileEditor.ApplyProfileFromDebugger(newProfile)

            ' 5. Set unsaved changes flag
            _ProfileEditor.MarkUnsavedChanges()

            ' 6. Push a new undo state
            _ProfileEditor.CaptureUndoState("Inspector Apply")

            ' Holding Shift at the moment of the click skips the confirmation box.
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                ' If Shift is held, do not show messagebox
                Return
            Else
                MessageBox.Show("Changes have been applied.", "Profile Updated", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            MessageBox.Show("Profile Editor is not available.", "Apply Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub


    ''' <summary>
    ''' F1 opens the help topic for this form. Returning True marks the key as handled, so it does
    ''' not reach the focused control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.F1 Then
            MouseEyesManager.Instance.ShowHelpForm(Me, "profile-inspector")
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
