''' <summary>
''' Runs a guided first-run tour as a top-most window that advances through a fixed sequence of
''' steps as the user acts on the eye windows. When it loads, it subscribes to the move, resize and
''' context-menu events of every existing MouseEyesForm and to the manager's NewFormCreated event.
''' Each handler advances the tour only when the current step matches its action, so actions done
''' out of order are ignored. Forms created later are subscribed as they appear. On closing, it
''' unsubscribes everything, marks the first-run experience as seen and saves settings when a main
''' form exists.
''' </summary>
Public Class TourForm

    ''' <summary>
    ''' Steps run strictly in declaration order, and each handler moves the tour forward by exactly
    ''' one step. Complete is terminal, and no handler leaves it.
    ''' </summary>
    Private Enum TourStep
        DragStep
        ResizeStep
        NewFormStep
        ContextMenuStep
        Complete
    End Enum


    ''' <summary>
    ''' Only the event handlers change this, and always forward, so a repeated action never moves
    ''' the tour backwards.
    ''' </summary>
    Private currentStep As TourStep
    Private mainForm As MouseEyesForm

    Public Sub New(owner As MouseEyesForm)
        InitializeComponent()

        mainForm = owner

        ' Starting at DragStep means the first move of any eye window advances the tour.
        currentStep = TourStep.DragStep
        Me.StartPosition = FormStartPosition.Manual
        ' Places the tour 20 px right of the owner, or left of it if it would overflow the working
        ' area, top-aligned and clamped vertically; e.g. owner Right 800 and width 400 give Left
        ' 820 because 1220 fits within 1920.
        LocateFormNearForm(owner, Me)
        ' Keeps the instructions visible above the eye windows the user is dragging and resizing.
        TopMost = True
        ShowInTaskbar = False
    End Sub

    Private Sub TourForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With AutoSize off, the text wraps inside a box inset 12 px on each side; e.g. a 400x300
        ' client area gives a 376x276 label at (12,12).
        lblInstructions.AutoSize = False
        lblInstructions.TextAlign = ContentAlignment.TopLeft
        lblInstructions.Location = New Point(12, 12)
        lblInstructions.Size = Me.ClientSize - New Size(24, 24)

        ' Only forms that exist at load time are subscribed here; later forms are picked up in
        ' OnNewFormCreated.
        For Each form As MouseEyesForm In MouseEyesManager.Instance.GetAllForms()
            AddHandler form.FormMoved, AddressOf OnFormMoved
            AddHandler form.FormResized, AddressOf OnFormResized
            AddHandler form.ContextMenuOpened, AddressOf OnContextMenuOpened
        Next
        AddHandler MouseEyesManager.Instance.NewFormCreated, AddressOf OnNewFormCreated

        ' The first instructions are shown only after all handlers are attached, so the first move
        ' cannot be missed.
        ShowDragStepInstructions()
    End Sub

    ''' <summary>
    ''' Both branches end with HasSeenFirstRunExperience set: CompleteTour sets it before closing,
    ''' and OnFormClosed sets it when the tour is closed early.
    ''' </summary>
    Private Sub btnCloseTour_Click(sender As Object, e As EventArgs) Handles btnCloseTour.Click
        If currentStep = TourStep.Complete Then
            CompleteTour()
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The location is not used; any move counts, but only while on DragStep.
    ''' </summary>
    Private Sub OnFormMoved(newLocation As Point)
        If currentStep = TourStep.DragStep Then
            currentStep = TourStep.ResizeStep
            ShowResizeStepInstructions()
        End If
    End Sub

    ''' <summary>
    ''' A resize made before the drag step finishes is ignored and is not counted later.
    ''' </summary>
    Private Sub OnFormResized(newSize As Size)
        If currentStep = TourStep.ResizeStep Then
            currentStep = TourStep.NewFormStep
            ShowNewFormStepInstructions()
        End If
    End Sub

    ''' <summary>
    ''' The new form is subscribed whatever the step, so the context-menu step can be done on it as
    ''' well.
    ''' </summary>
    Private Sub OnNewFormCreated(newForm As MouseEyesForm)
        If currentStep = TourStep.NewFormStep Then
            currentStep = TourStep.ContextMenuStep
            ShowContextMenuStepInstructions()
        End If
        AddHandler newForm.FormMoved, AddressOf OnFormMoved
        AddHandler newForm.FormResized, AddressOf OnFormResized
        AddHandler newForm.ContextMenuOpened, AddressOf OnContextMenuOpened
    End Sub

    Private Sub OnContextMenuOpened()
        If currentStep = TourStep.ContextMenuStep Then
            currentStep = TourStep.Complete
            ShowTourCompleteScreen()
        End If
    End Sub

    Private Sub ShowDragStepInstructions()
        lblInstructions.Text =
    "Welcome to MouseEyes - Let's take a tour" & vbCrLf &
    "====================================" & vbCrLf & vbCrLf &
    "Step 1 of 5" & vbCrLf & vbCrLf &
    "Move Your MouseEyes Window" & vbCrLf & vbCrLf &
    "MouseEyes windows can be positioned anywhere on your desktop." & vbCrLf &
    "Many users place them near the top of the screen or on a secondary monitor." & vbCrLf & vbCrLf &
    "Try dragging the eyes with the left mouse button to move MouseEyes to a new location."
    End Sub

    Private Sub ShowResizeStepInstructions()
        lblInstructions.Text =
    "Welcome to MouseEyes" & vbCrLf &
    "====================================" & vbCrLf & vbCrLf &
    "Step 2 of 5" & vbCrLf & vbCrLf &
    "Great! You just moved a MouseEyes window." & vbCrLf & vbCrLf &
    "Resize MouseEyes" & vbCrLf & vbCrLf &
    "MouseEyes can be made larger for visibility or smaller to conserve desktop space." & vbCrLf &
    "Use a size that fits comfortably in your workspace." & vbCrLf & vbCrLf &
    "Hold Shift while the mouse is over MouseEyes to reveal the resize handles, then drag one of the red corner squares."
    End Sub

    Private Sub ShowNewFormStepInstructions()
        lblInstructions.Text =
    "Welcome to MouseEyes" & vbCrLf &
    "====================================" & vbCrLf & vbCrLf &
    "Step 3 of 5" & vbCrLf & vbCrLf &
    "Great! You just resized a MouseEyes window." & vbCrLf & vbCrLf &
    "Create Another Window" & vbCrLf & vbCrLf &
    "MouseEyes supports multiple independent windows." & vbCrLf &
    "Many users place extra eyes on additional monitors or different areas of the desktop." & vbCrLf & vbCrLf &
    "Hold the Ctrl key while dragging the eyes to create another MouseEyes window."
    End Sub

    ''' <summary>
    ''' The wording depends on whether the license policy allows multiple windows under the current
    ''' effective state, since an unlicensed extra window does not stay open.
    ''' </summary>
    Private Sub ShowContextMenuStepInstructions()
        Dim resultsMessage As String

        If Not LicensePolicy.CanOpenMultipleWindows(
        LicenseManager.Instance.EffectiveState) Then
            resultsMessage = "That's how creating an additional MouseEyes window works. " &
                         "Since your license isn't active, the MouseEyes preview window " &
                         "closed automatically - install a license to keep extra MouseEyes windows."
        Else
            resultsMessage = "Great! You created an additional MouseEyes window."
        End If

        lblInstructions.Text =
        "Welcome to MouseEyes" & vbCrLf &
        "====================================" & vbCrLf & vbCrLf &
        "Step 4 of 5" & vbCrLf & vbCrLf &
         resultsMessage & vbCrLf & vbCrLf &
        "Open The MouseEyes Menu" & vbCrLf & vbCrLf &
        "The MouseEyes menu provides access to profiles, settings, help, licensing and other features." & vbCrLf &
        "Most MouseEyes features can be accessed from this menu." & vbCrLf & vbCrLf &
        "Right-click the eyes to open the menu."
    End Sub

    Private Sub ShowTourCompleteScreen()
        ' The fixed-width font keeps the space-padded shortcut column aligned.
        lblInstructions.Font = New Font("Consolas", 9.75F, FontStyle.Regular)
        lblInstructions.Text = "Congratulations!" & vbCrLf & vbCrLf &
        "You have completed the MouseEyes tour." & vbCrLf & vbCrLf &
        "You now know how to:" & vbCrLf &
        "✓ Move MouseEyes windows" & vbCrLf &
        "✓ Resize MouseEyes windows" & vbCrLf &
        "✓ Create multiple windows" & vbCrLf &
        "✓ Open the MouseEyes menu" & vbCrLf & vbCrLf &
        "Helpful shortcuts:" & vbCrLf & vbCrLf &
        "F1               Open Help" & vbCrLf &
        "Arrow Keys       Move Window" & vbCrLf &
        "Shift+Arrows     Move Faster" & vbCrLf &
        "+ / -            Resize Window" & vbCrLf &
        "Shift + / -      Resize Faster" & vbCrLf &
        "Delete           Close Window" & vbCrLf &
        "Shift+Delete     Quit MouseEyes" & vbCrLf & vbCrLf &
        "Enjoy MouseEyes!"
    End Sub

    ''' <summary>
    ''' Saving needs a main form as a reference, so the flag stays only in memory when none exists;
    ''' the closing pass then sees the flag already set and does not save again.
    ''' </summary>
    Private Sub CompleteTour()
        Dim settings = MouseEyesManager.Instance.Settings
        settings.HasSeenFirstRunExperience = True
        Dim referenceForm = MouseEyesManager.Instance.GetMainForm
        If referenceForm IsNot Nothing Then
            MouseEyesSettingsRepository.SaveRuntimeSettings(MouseEyesManager.Instance, referenceForm)
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' The manager is a shared instance, so its event subscription would keep this closed form
    ''' reachable and its handlers would keep running; every handler is removed before closing
    ''' completes.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Remove event handlers from the manager
        RemoveHandler MouseEyesManager.Instance.NewFormCreated, AddressOf OnNewFormCreated

        ' Remove event handlers from all forms
        For Each f In MouseEyesManager.Instance.GetAllForms().OfType(Of MouseEyesForm)()
            RemoveHandler f.FormMoved, AddressOf OnFormMoved
            RemoveHandler f.FormResized, AddressOf OnFormResized
            RemoveHandler f.ContextMenuOpened, AddressOf OnContextMenuOpened
        Next

        ' Settings may be Nothing, in which case nothing is marked or saved.
        Dim settings = MouseEyesManager.Instance.Settings

        ' Complete the tour if necessary
        If settings IsNot Nothing Then
            ' The flag is nullable, and Nothing counts as not yet seen; closing mid-tour marks it
            ' seen just as completing does.
            If Not settings.HasSeenFirstRunExperience.GetValueOrDefault(False) Then
                settings.HasSeenFirstRunExperience = True
                Dim referenceForm = MouseEyesManager.Instance.GetMainForm
                If referenceForm IsNot Nothing Then
                    MouseEyesSettingsRepository.SaveRuntimeSettings(MouseEyesManager.Instance, referenceForm)
                End If

            End If
        End If
        ' The base call comes last, so FormClosed subscribers run only after cleanup and saving.
        MyBase.OnFormClosed(e)  ' Call the base class implementation last
    End Sub

    ''' <summary>
    ''' Builds the same layout as the Show methods from parameters: header, "Step n of m", then
    ''' title, description and action, separated by blank lines.
    ''' </summary>
    Private Sub ShowInstruction(stepNumber As Integer, totalSteps As Integer, title As String, description As String, actionText As String)
        lblInstructions.Text =
            $"Welcome to MouseEyes{vbCrLf}" &
            $"===================================={vbCrLf}{vbCrLf}" &
            $"Step {stepNumber} of {totalSteps}{vbCrLf}{vbCrLf}" &
            $"{title}{vbCrLf}{vbCrLf}" &
            $"{description}{vbCrLf}{vbCrLf}" &
            $"{actionText}"
    End Sub

End Class
