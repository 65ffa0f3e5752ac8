Imports System.ComponentModel
Imports System.Configuration
Imports System.Drawing
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices.JavaScript.JSValue
Imports System.Runtime.Intrinsics.X86
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Win32
Imports MouseEyes.MouseEyesManager

Public Class MouseEyesManager

#Region "Constants"
    Private Const MOUSE_TIMER_INTERVAL_DEFAULT As Integer = 100  ' How often to check the cursor position
    Private Const TOPMOST_REFRESH_TIMER_INTERVAL_DEFAULT As Integer = 3000 ' How often to Refresh the topMostTimer
    Private Const ALLOW_ON_TASKBAR_DEFAULT As Boolean = True
    Private Const ALWAYS_ON_TOP_DEFAULT As Boolean = True
    Private Const HELP_FILE_NAME As String = "MouseEyes_Help.html"
    Private Const DEV_HELP_DIR As String = "C:\Users\talvebex\OneDrive\Programs\MouseEyes\Help Installer Payload\Help\"
#End Region
#Region "MouseEyes Topic Constants"
    Public Const HELP_TOPIC_MOUSEEYES_MAIN As String = "mouseeyes"
    Public Const HELP_TOPIC_QUICK_START As String = "quick-start"
    Public Const HELP_TOPIC_SINGLEEYE As String = "Single-Eye"
    Public Const HELP_TOPIC_MOUSEMAP As String = "MouseMap"
    Public Const HELP_TOPIC_POINTER As String = "pointer-profile"
    Public Const HELP_TOPIC_CPU_NETWOR_PROFILE As String = "cpu-network-profile"
    Public Const HELP_TOPIC_PROFILE_EDITOR As String = "mouseeyes-profile-editor-help"
    Public Const HELP_TOPIC_SETTINGS As String = "Settings"
    Public Const HELP_TOPIC_INFORMATION_PANEL As String = "mouseeyes-information-panel"
    Public Const HELP_TOPIC_PROFILE_INSPECTOR As String = "profile-inspector"
    Public Const HELP_TOPIC_CUSTOM_PROFILE As String = "mouseeyes"
    Public Const HELP_TOPIC_PROFILE_LIBRARY As String = "profile-library-download-more-eyes"
#End Region

#Region "Fields"
    ' Forms List
    Private forms As New List(Of ProfileCanvasFormAbstract)

    Private Shared _instance As MouseEyesManager
    Private _SettingsSaved As Boolean = False
    Private _AllowedOnTaskbar As Boolean = True
    Private _AlwaysOnTop As Boolean = True
    Private _ShowSplashAtStartup As Boolean = True
    Private _RunAtWindowsStartup As Boolean = False
    Private _hotkeyJumpToCenter As hotKeyJumpToCenterSetting
    Private _hotKeyFlashMouse As hotKeyFlashMouseSetting
    Private Shared _IsQuitting As Boolean = False

    Private version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
    Public JSONVersionSring As String
    Private _InitialProfile As EyeProfileStructure
    Public Const MAP_PADDING As Integer = 0

    Private _profileEditor As ProfileEditorForm = Nothing

    Private _infoPanelForm As Form = Nothing

    ' Help form singleton — only one MouseEyes_Help.html window open at a time.
    ' ShowHelpForm reuses this instance; FormClosed resets it to Nothing so the
    ' next call creates a fresh form.
    Friend _helpForm As Form = Nothing

    ' Tour form singleton — prevents double-launch from both the main form
    ' welcome dialog and any other trigger path.  FormClosed resets it to
    ' Nothing so subsequent calls create a fresh instance.
    Friend _tourForm As TourForm = Nothing

    ' Profile Library singleton — only one Profile Library window open at a time.
    Private _profileLibraryForm As ProfileLibraryForm = Nothing

    Private _settings As MouseEyesJSONStructure

    'Moderator Configuration
    Private _moderatorConfig As ModeratorConfig
    Private hotkeyWindow As HotkeyMessageWindow = Nothing

    Private _lastGoodCenterSetting As hotKeyJumpToCenterSetting = hotKeyJumpToCenterSetting.Off
    Private _lastGoodFlashSetting As hotKeyFlashMouseSetting = hotKeyFlashMouseSetting.Off

#End Region

#Region "Properties"
    'Settings Boolean prop._SettingsSaved
    Friend Property SettingsSaved As Boolean
        Get
            Return _SettingsSaved
        End Get
        Set(value As Boolean)
            _SettingsSaved = value
        End Set
    End Property

    'Settings AllowedOnTaskbar prop.
    Public Property AllowedOnTaskbar As Boolean
        Get
            Return _AllowedOnTaskbar
        End Get
        Set(value As Boolean)
            _AllowedOnTaskbar = value
        End Set
    End Property
    'Settings AlwaysOnTop prop.
    Public Property AlwaysOnTop As Boolean
        Get
            Return _AlwaysOnTop
        End Get
        Set(value As Boolean)
            _AlwaysOnTop = value
        End Set
    End Property
    'Settings ShowSplashAtStartup prop.
    Public Property ShowSplashAtStartup As Boolean
        Get
            Return _ShowSplashAtStartup
        End Get
        Set(value As Boolean)
            _ShowSplashAtStartup = value
        End Set
    End Property
    'Settings RunAtWindowsStartup prop.
    Public Property RunAtWindowsStartup As Boolean
        Get
            Return _RunAtWindowsStartup
        End Get
        Set(value As Boolean)
            _RunAtWindowsStartup = value
        End Set
    End Property
    'Settings InitialProfile prop.
    Public Property InitialProfile As EyeProfileStructure
        Get
            Return _InitialProfile
        End Get
        Set(value As EyeProfileStructure)
            _InitialProfile = value
        End Set
    End Property

    Public Event NewFormCreated(ByVal newForm As MouseEyesForm)

    ' User-selectable mouse hotkey for jump-to-center.  Off leaves the hotkey
    ' unregistered; other values map to a modifier set in TryRegisterCenterCombo.
    Friend Property hotkeyJumpToCenter As hotKeyJumpToCenterSetting
        Get
            Return _hotkeyJumpToCenter
        End Get
        Set(value As hotKeyJumpToCenterSetting)
            _hotkeyJumpToCenter = value
        End Set
    End Property
    'Flash Mouse hotkey
    Friend Property hotKeyFlashMouse As hotKeyFlashMouseSetting
        Get
            Return _hotKeyFlashMouse
        End Get
        Set(value As hotKeyFlashMouseSetting)
            _hotKeyFlashMouse = value
        End Set
    End Property

    Public Shared Property IsQuitting As Boolean
    Get
            Return _IsQuitting
        End Get
        Set(value As Boolean)
            _IsQuitting = value
        End Set
    End Property

    Private _shutdownInProgress As Boolean = False
    Private _managerApprovedClose As Boolean = False
    ''' <summary>
    ''' The value range is 0 = Off, 1 = Top 10% and 2 = Top 25%.
    ''' </summary>
    Private _DebugWindowFiltering As Integer = 0  ' 0=Off, 1=Top 10%, 2=Top 25%
    Public Property DebugWindowFiltering As Integer
        Get
            Return _DebugWindowFiltering
        End Get
        Set(value As Integer)
            _DebugWindowFiltering = value
        End Set
    End Property

    Private WithEvents _mouseTimer As New Timer With {.Interval = MOUSE_TIMER_INTERVAL_DEFAULT}
    Private WithEvents _layoutDebounceTimer As New Timer With {.Interval = 250}   ' wait 250ms after last change before reflowing
    Private _layoutReflowPending As Boolean = False
    Friend ReadOnly Property MouseTimerInterval As Integer
        Get
            Return _mouseTimer.Interval
        End Get
    End Property
    Private WithEvents _topMostRefreshTimer As New Timer With {.Interval = TOPMOST_REFRESH_TIMER_INTERVAL_DEFAULT}
    Friend ReadOnly Property TopMostRefreshTimerInterval As Integer
        Get
            Return _topMostRefreshTimer.Interval
        End Get
    End Property
    Public ReadOnly Property Settings As MouseEyesJSONStructure
        Get
            ' Initializes the Settings structure which gets the value from the JSON file
            If _settings Is Nothing Then
                InitializeFromSettings(Nothing)
            End If

            Return _settings
        End Get
    End Property


    ''' <summary>Gets the moderator configuration if moderator mode is active.</summary>
    Public ReadOnly Property ModeratorConfig As ModeratorConfig
        Get
            Return _moderatorConfig
        End Get
    End Property

    ''' <summary>Tells you if moderator mode is active (configuration loaded, enabled and a moderator key present).</summary>
    Public ReadOnly Property IsModeratorEnabled As Boolean
        Get
            ' All three conditions must hold; a loaded configuration with an empty key still
            ' counts as disabled.
            If _moderatorConfig Is Nothing Then Return False
            If Not _moderatorConfig.ModeratorEnabled Then Return False
            If String.IsNullOrWhiteSpace(_moderatorConfig.ModeratorKey) Then Return False

            Return True
        End Get
    End Property

    ''' <summary>Gets the MouseEyes API key if in moderator mode.</summary>
    Public ReadOnly Property MouseEyesApiKey As String
        Get
            If _moderatorConfig Is Nothing Then Return String.Empty
            Return _moderatorConfig.MouseEyesApiKey
        End Get
    End Property

    Public ReadOnly Property ProfileEditor As ProfileEditorForm
        Get
            Return _profileEditor
        End Get
    End Property

#End Region


#Region "Initialization"
    Public Shared ReadOnly Property Instance As MouseEyesManager
        Get
            If _instance Is Nothing Then
                _instance = New MouseEyesManager()
            End If
            Return _instance
        End Get
    End Property

    Public ReadOnly Property MouseTimer As Timer
        Get
            Return _mouseTimer
        End Get
    End Property
    Public ReadOnly Property TopMostRefreshTimer As Timer
        Get
            Return _topMostRefreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Both timers start with their default intervals (100 ms and 3000 ms) until
    ''' InitializeFromSettings applies the saved ones.
    ''' </summary>
    Private Sub New()
        _mouseTimer.Start()

        _topMostRefreshTimer.Start()

        ' Reflow the layout when system preferences, the session, the power
        ' mode or the display settings change.
        AddHandler SystemEvents.UserPreferenceChanged, AddressOf OnUserPreferenceChanged
        AddHandler SystemEvents.SessionSwitch, AddressOf OnSessionSwitch
        AddHandler SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf OnDisplaySettingsChanged
    End Sub

#End Region
#Region "Shutdown"
    ''' <summary>
    ''' The Only way to request/notify that a form is closing
    ''' Managed closing and saving all settings from within
    ''' the beginshutdown method
    ''' </summary>
    ''' <param name="form">the from closing</param>
    ''' <param name="e">the formclosing event args</param>
    Public Sub RequestFormClose(form As MouseEyesForm, e As FormClosingEventArgs)
        If form Is Nothing Then Return

        If form.IsTourPreview Then
            UnregisterForm(form)
            Return   'allow Closing
        End If

        If _managerApprovedClose Then
            UnregisterForm(form)
            Return   'allow Closing
        End If

        If _shutdownInProgress Then
            UnregisterForm(form)
            Return   'allow Closing
        End If

        ' Every ordinary user close is cancelled here and re-issued by RequestCloseForm. This lets
        ' the last remaining window turn into an application shutdown instead of closing alone.
        e.Cancel = True

        RequestCloseForm(form)
    End Sub

    Public Sub RequestCloseForm(form As MouseEyesForm)
        If form Is Nothing OrElse _shutdownInProgress Then Exit Sub

        ' User wants THIS window closed.
        ' If this is the last window, escalate to application shutdown.
        If GetMouseEyesFormsOpenCount() <= 1 Then
            RequestShutdown(ShutdownRequestKind.ApplicationShutdown)
            Return
        End If

        ' Multiple windows open → close only this one.
        ' Set flag so RequestFormClose will allow it through.
        _managerApprovedClose = True
        ' form.Close raises FormClosing synchronously, which re-enters RequestFormClose while the
        ' flag is True, so the close is allowed and the form unregistered. Finally clears the flag
        ' even if Close throws, so later user closes are intercepted again.
        Try
            form.Close()
        Finally
            _managerApprovedClose = False
        End Try
    End Sub

#Region "Public request entrypoint"

    Public Enum ShutdownRequestKind
        CloseSingleForm
        ApplicationShutdown
        WindowsShutdown
    End Enum

    Public Enum ShutdownRequestResult
        ShutdownExecuted
        Cancelled
    End Enum

    ''' <summary>
    ''' Central shutdown-request entry point.
    ''' All close paths should route through here.
    ''' If a child form is dirty/in-edit, the child cancels 
    ''' and the manager aborts shutdown.
    ''' </summary>
    Public Sub RequestShutdown(
    Optional requestKind As ShutdownRequestKind = ShutdownRequestKind.ApplicationShutdown
)
        If _shutdownInProgress Then Exit Sub

        ' ---------------------------------------------------------
        ' Ask child editor windows if they are safe to shut down
        ' ---------------------------------------------------------
        If ProfileEditor IsNot Nothing AndAlso
       Not ProfileEditor.IsDisposed Then

            ' A cancelling editor stops the whole request, and IsQuitting is reset so other code
            ' does not treat the application as exiting.
            Dim childResult = ProfileEditor.RequestShutdown()

            If childResult = ShutdownRequestResult.Cancelled Then
                IsQuitting = False

                ' For a single-form close request, we can still continue
                ' closing the requesting form, but we should not escalate
                ' into full application shutdown.
                Return
            End If
        End If

        If _profileLibraryForm IsNot Nothing AndAlso
       Not _profileLibraryForm.IsDisposed Then

            Dim libraryResult = _profileLibraryForm.RequestShutdown()

            If libraryResult = ShutdownRequestResult.Cancelled Then
                IsQuitting = False
                Return
            End If
        End If

        ' ---------------------------------------------------------
        ' Child window approved shutdown (or none were open)
        ' ---------------------------------------------------------
        BeginShutdown()
    End Sub

#End Region
    Public Sub BeginShutdown()
        If _shutdownInProgress Then Exit Sub
        ' Last chance for child editors to cancel shutdown
        If ProfileEditor IsNot Nothing AndAlso
       Not ProfileEditor.IsDisposed Then

            ' The editor is asked again here because BeginShutdown can be called directly without
            ' going through RequestShutdown.
            Dim result = ProfileEditor.RequestShutdown()

            If result = ShutdownRequestResult.Cancelled Then
                ' User canceled — abort shutdown
                IsQuitting = False
                Exit Sub
            End If
        End If
        ' Set before any window is closed so that RequestFormClose lets every FormClosing through
        ' instead of cancelling it and re-entering the shutdown path. It also makes later calls to
        ' RequestShutdown, RequestCloseForm and BeginShutdown return at once.
        _shutdownInProgress = True
        IsQuitting = True

        ' Runtime settings come from forms(0), the earliest registered form still present.
        ' SettingsSaved ensures they are written at most once per session.
        Dim formToSave As ProfileCanvasFormAbstract = GetFormToSave()

        If Not SettingsSaved AndAlso formToSave IsNot Nothing Then
            MouseEyesSettingsRepository.SaveRuntimeSettings(Me, formToSave)
            SettingsSaved = True
        End If

        ' Close non mouse-eyes forms
        For Each frm As System.Windows.Forms.Form In Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
            If Not TypeOf frm Is MouseEyesForm AndAlso
               Not frm.IsDisposed Then
                frm.Close()
            End If
        Next
        ' Both permanent hotkey ids are unregistered and the message window is disposed before the
        ' MouseEyes forms close.
        ShutdownGlobalHotkey()

        ' Close MouseEyes forms LAST
        _managerApprovedClose = True
        ' The list is a snapshot because each Close goes through RequestFormClose, which calls
        ' UnregisterForm and changes forms while this loop runs.
        For Each frm As MouseEyesForm In forms.OfType(Of MouseEyesForm)().ToList()
            If Not frm.IsDisposed Then
                frm.Close()
            End If
        Next
        _managerApprovedClose = False
        Application.Exit()
    End Sub

#End Region

#Region "Methods"
#Region "Profile Methods"
    Public Sub ShowProfileEditor()
        If _profileEditor IsNot Nothing AndAlso
       Not _profileEditor.IsDisposed Then

            If _profileEditor.WindowState = FormWindowState.Minimized Then
                _profileEditor.WindowState = FormWindowState.Normal
            End If

            _profileEditor.Activate()
            _profileEditor.BringToFront()
            Exit Sub
        End If

        _profileEditor = New ProfileEditorForm()

        AddHandler _profileEditor.FormClosed,
        Sub()
            _profileEditor = Nothing
        End Sub

        _profileEditor.Show()
        _profileEditor.Activate()
        _profileEditor.BringToFront()
    End Sub
#End Region
#Region "StartFirstRunTour"
    Public Sub StartFirstRunTour(Optional callingForm As ProfileCanvasFormAbstract = Nothing)

        Dim mainForm As MouseEyesForm = GetMainForm()
        ' A tour is only started once a MouseEyes form has a window handle, because TourForm is
        ' built around that form.
        If mainForm Is Nothing Then Exit Sub

        ' If tour already open, close it first
        If _tourForm IsNot Nothing AndAlso
       Not _tourForm.IsDisposed Then
            ' Closing the old tour raises its FormClosed handler, which sets _tourForm to Nothing,
            ' before the new instance is assigned. That handler therefore cannot clear the
            ' reference to the new tour.
            _tourForm.Close()
            _tourForm = Nothing
        End If

        _tourForm = New TourForm(mainForm)

        AddHandler _tourForm.FormClosed,
        Sub()
            _tourForm = Nothing
        End Sub

        _tourForm.Show()

    End Sub

    ''' <summary>
    ''' Only the first live MouseEyes form in Application.OpenForms order is compared. Any other
    ''' form returns False.
    ''' </summary>
    Public Function IsFormFirst(form As MouseEyesForm) As Boolean
        If form Is Nothing OrElse form.IsDisposed Then Return False

        For Each openForm As Form In Application.OpenForms
            Dim frm As MouseEyesForm = TryCast(openForm, MouseEyesForm)
            If frm IsNot Nothing AndAlso Not frm.IsDisposed Then
                Return Object.ReferenceEquals(frm, form)
            End If
        Next

        Return False
    End Function

#End Region
#Region "Form Registration"

    ''' <summary>
    ''' Returns Nothing when no form is registered; otherwise returns the earliest registered form
    ''' still present.
    ''' </summary>
    Public Function GetFormToSave() As ProfileCanvasFormAbstract
        If forms.Count = 0 Then Return Nothing

        Return forms(0)
    End Function

    Public Sub RegisterForm(form As ProfileCanvasFormAbstract, Optional isOriginal As Boolean = False)
        ' A form that is already registered is ignored: no event is raised, and neither its
        ' profile nor its TopMost state changes.
        If Not forms.Contains(form) Then
            forms.Add(form)

            ' Only raise NewFormCreated for MouseEyesForm instances
            If TypeOf form Is MouseEyesForm Then
                RaiseEvent NewFormCreated(CType(form, MouseEyesForm))
            End If
            ' Always assign default profile to the first form created

            If forms.Count = 1 Then
                Dim defaultProfile = ProfileRegistry.GetProfileById("two_eyes")
                If defaultProfile Is Nothing Then
                    defaultProfile = New EyeProfileStructure With {
                .Id = "two_eyes",
                .Name = "Two Eyes",
                .Type = ProfileType.Eyes,
                .IsCustom = False,
                .Description = "Default profile with two eyes.",
                .ProfileWidthPercentage = 2.1
            }

                End If

                form.CurrentProfile = defaultProfile
            End If
            ' Each newly registered form takes the manager's current AlwaysOnTop value.
            form.TopMost = AlwaysOnTop
        End If
    End Sub

    Public Sub UnregisterForm(form As ProfileCanvasFormAbstract)
        If forms.Contains(form) Then
            forms.Remove(form)
        End If
    End Sub

    Public Function GetAllForms() As List(Of ProfileCanvasFormAbstract)
        Return forms
    End Function

    ''' <summary>
    ''' Returns the earliest registered MouseEyes form that has a handle and is not disposed. It
    ''' returns Nothing before any window handle exists.
    ''' </summary>
    Public Function GetMainForm() As MouseEyesForm
        For Each form As ProfileCanvasFormAbstract In forms
            If TypeOf form Is MouseEyesForm AndAlso
                    Not form.IsDisposed AndAlso
                    form.IsHandleCreated Then
                Return CType(form, MouseEyesForm)
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' The id is derived from the current count. With three forms registered and one unregistered,
    ''' the next id is 3 again.
    ''' </summary>
    Public Function GetNextFormId() As Integer
        Return forms.Count + 1
    End Function

#End Region

    ''' <summary>
    ''' The cursor position is read once per tick and shared by all visible forms. The default 100
    ''' ms interval gives ten updates a second.
    ''' </summary>
    Private Sub mouseTimer_Tick(sender As Object, e As EventArgs) Handles _mouseTimer.Tick
        Dim cursorPosition As Point = Cursor.Position

        For Each form As ProfileCanvasFormAbstract In forms
            If form.Visible AndAlso Not form.IsDisposed Then
                form.MouseTimerTick(cursorPosition)
            End If
        Next
        ' The editor is not a registered form; its FormClosed clears _profileEditor, ending its ticks.
        If _profileEditor IsNot Nothing AndAlso _profileEditor.Visible Then _profileEditor.MouseTimerTick(cursorPosition)
    End Sub

    Private Sub topMostRefreshTimer_Tick(sender As Object, e As EventArgs) Handles _topMostRefreshTimer.Tick
        ' With taskbar placement disallowed, the timer stops itself. It restarts only from
        ' InitializeFromSettings or the settings dialog.
        If AllowedOnTaskbar Then
            For Each form As ProfileCanvasFormAbstract In forms
                If AlwaysOnTop AndAlso
               form.Visible AndAlso
               Not form.IsDisposed AndAlso
               TypeOf form Is MouseEyesForm Then
                    CType(form, MouseEyesForm).ForceTopMost()
                End If
            Next
        Else
            _topMostRefreshTimer.Stop()
        End If
    End Sub

    Private Sub OnDisplaySettingsChanged(sender As Object, e As EventArgs)
        ' A monitor dock / undock / resolution change has completed.  The WM
        ' message fires when the change is done, so no manual stabilization
        ' delay is needed.  Schedule a debounced reflow so all forms move
        ' to safe positions after the desktop has re-tiled.
        ScheduleLayoutReflow()

        Dim wa = Screen.PrimaryScreen.WorkingArea
    End Sub


    Private Sub UpdateSize()
        ' Force topmost again with new properties
        For Each form As ProfileCanvasFormAbstract In forms
            If AlwaysOnTop AndAlso
               form.Visible AndAlso
               Not form.IsDisposed AndAlso
               TypeOf form Is MouseEyesForm Then
                CType(form, MouseEyesForm).ForceTopMost()
            End If
        Next
    End Sub

    Public Sub CreateNewForm(size As Size, originalLocation As Point, dragOffset As Point, profile As EyeProfileStructure)
        ' Create new form at current cursor position
        Dim eyeState = LicenseManager.Instance.State
        Dim eyeCount As Integer = GetMouseEyesFormsOpenCount()
        Dim effectiveState = LicenseManager.Instance.EffectiveState
        Dim currentState = LicenseManager.Instance.State
        Dim tourActive = _tourForm IsNot Nothing AndAlso
                    Not _tourForm.IsDisposed

        Dim createAsTourPreview = False

        ' Gate multiple-window creation using LicensePolicy (canonical source).
        ' During an active first-run tour, free users may create exactly ONE
        ' preview window even though they are not licensed for multi-window use.
        If Not LicensePolicy.CanOpenMultipleWindows(effectiveState) Then
            If tourActive Then
                createAsTourPreview = True
            Else
                Dim message = LicensePolicy.MultipleWindowsBlockedMessage(effectiveState, currentState)

                ' When the policy returns no message, the request is refused without any prompt.
                If Not String.IsNullOrWhiteSpace(message) Then
                    Using aboutForm As New AboutForm()
                        aboutForm.ConfigureAsLicensePrompt(vbCrLf & vbCrLf & message)
                        aboutForm.ShowDialog()
                    End Using
                End If

                Exit Sub
            End If
        End If
        ' Subtracting the grab offset keeps the grabbed point under the cursor. For example, a
        ' cursor at (500,300) with an offset of (20,10) places the form at (480,290).
        Dim formLocation As Point = Cursor.Position - dragOffset
        Dim form As New MouseEyesForm(size, formLocation) With {.IsTourPreview = createAsTourPreview}
        With form
            .CurrentProfile = profile
            .ApplyProfile(profile)
            .Show()
            .Activate()
            .Refresh()
            ' The mouse is captured before StartDrag so the drag continues with the button press
            ' that created the window.
            .Capture = True
            .StartDrag(Cursor.Position, dragOffset)
        End With
    End Sub
#End Region
#Region "Initialize From Settings"
    ''' <summary>
    ''' Initializes the singleton instance from the settings JSON file. This 
    ''' is called once manager is first called, setting up most user defined settings
    ''' from the last run.
    ''' </summary>
    Public Sub InitializeFromSettings(form As ProfileCanvasFormAbstract)

        ' Subs that query the settings for values, that would not have significant effect if called more than once per session
        Dim initializeNoSave As Boolean = If(form Is Nothing, True, False)

        Dim loadResult = MouseEyesSettingsRepository.LoadOrCreateDefaults()
        _settings = loadResult.Settings
        ' When loading gives Nothing, _settings stays Nothing, so the next read of the Settings
        ' property tries to load again.
        If _settings Is Nothing Then Return
        If Not initializeNoSave Then LicenseManager.Instance.Refresh()

        ' --- Apply values from settings ---
        _mouseTimer.Interval = _settings.MouseTimerInterval
        _topMostRefreshTimer.Interval = _settings.TopMostRefreshTimerInterval
        AllowedOnTaskbar = _settings.AllowedOnTaskbar
        AlwaysOnTop = _settings.alwaysOnTop
        ShowSplashAtStartup = If(_settings.ShowSplashAtStartup.HasValue,
                        _settings.ShowSplashAtStartup.Value,
                        True) ' default = show
        ' Allowing forms on the taskbar forces AlwaysOnTop to True, overriding the saved
        ' alwaysOnTop value.
        If AllowedOnTaskbar Then
            _topMostRefreshTimer.Start()
            AlwaysOnTop = True

        Else
            _topMostRefreshTimer.Stop()
        End If

        ' Jump-to-center hotkey: 0=CtrlWinHome, 1=CtrlAltShiftHome, 2=Off.  Out-of-range value → CtrlWinHome.

        If _settings.HotkeyJumpToCenter >= 0 AndAlso _settings.HotkeyJumpToCenter <= 2 Then
            hotkeyJumpToCenter = CType(_settings.HotkeyJumpToCenter, hotKeyJumpToCenterSetting)

        Else
            hotkeyJumpToCenter = hotKeyJumpToCenterSetting.CtrlWinHome
        End If

        If _settings.HotkeyFlashMouse >= 0 AndAlso _settings.HotkeyFlashMouse <= 2 Then
            hotKeyFlashMouse = CType(_settings.HotkeyFlashMouse, hotKeyFlashMouseSetting)

        Else
            hotKeyFlashMouse = hotKeyFlashMouseSetting.CtrlWinEnd
        End If

        RunAtWindowsStartup = If(_settings.RunAtWindowsStartup.HasValue,
                         _settings.RunAtWindowsStartup.Value,
                         False)

        ' Debug console window filtering level: 0=Off, 1=Top 10%, 2=Top 25%.
        DebugWindowFiltering = Math.Max(0, _settings.DebugWindowFiltering.GetValueOrDefault(0))

        ' Keep startup state in sync
        StartupManager.CleanupIfStalePointer()
        StartupManager.SetEnabled(RunAtWindowsStartup, "")

        If Not initializeNoSave Then

            RegisterHotkeysAtStartup()
            ' A missing or non-positive saved size falls back to 300×150.
            If _settings.FormSize.IsEmpty OrElse _settings.FormSize.Width <= 0 OrElse _settings.FormSize.Height <= 0 Then
                form.Size = New Size(300, 150)
            Else
                form.Size = _settings.FormSize
            End If

            ' If the settings were reset, shift the form up so MouseEyes
            ' appears on the visible desktop area.
            If loadResult.WasReset Then
                Dim workArea = Screen.PrimaryScreen.WorkingArea
                Dim height = form.Location.Y - workArea.Top
                Dim shift = Math.Min(240, Math.Max(0, height))
                form.Location = New Point(form.Location.X, form.Location.Y - shift)

            Else
                form.Location = _settings.FormLocation
            End If

            Dim profile As EyeProfileStructure = Nothing

            ' The profile is looked up first in the registry, then by loading it by id, and
            ' finally falls back to two_eyes.
            If Not String.IsNullOrWhiteSpace(_settings.LastProfileID) Then
                profile = ProfileRegistry.GetProfileById(_settings.LastProfileID)

                If profile Is Nothing Then
                    profile = ProfileRegistry.LoadProfileById(_settings.LastProfileID)
                End If
            End If

            If profile Is Nothing Then
                profile = ProfileRegistry.GetProfileById("two_eyes")
            End If

            ' The license policy may replace the chosen profile with one the current license state
            ' allows.
            Dim currentProfile As EyeProfileStructure = LicensePolicy.GetRuntimeAllowedProfile(profile,
                                                                       LicenseManager.Instance.EffectiveState,
                                                                       False)

            form.CurrentProfile = currentProfile

            If currentProfile IsNot Nothing Then
                ' The width follows the current height. A height of 150 with
                ' ProfileWidthPercentage 2.1 gives a width of 315; CInt rounds half values to
                ' even.
                Dim calculatedWidth = CInt(form.Height * currentProfile.ProfileWidthPercentage)
                form.Size = New Size(calculatedWidth, form.Height)
                form.ApplyProfile(currentProfile)
            End If

            Dim formRef = TryCast(form, MouseEyesForm)
            If formRef IsNot Nothing Then
                ' Placement mode 1 means over the taskbar. Edge values outside 0..3 are treated as
                ' 0.
                If _settings.TaskbarPlacementMode.HasValue AndAlso _settings.TaskbarPlacementMode.Value = 1 Then
                    Dim dockEdgeInt As Integer = If(_settings.TaskbarPlacementEdge.HasValue, _settings.TaskbarPlacementEdge.Value, 0)

                    If dockEdgeInt < 0 OrElse dockEdgeInt > 3 Then
                        dockEdgeInt = 0
                    End If
                    Dim taskbarIntent As New TaskbarPlacementManager.PlacementIntent With {.Mode = TaskbarPlacementManager.PlacementMode.OverTaskbar,
                    .DockEdge = CType(dockEdgeInt, TaskbarPlacementManager.Edge),
                    .OffsetAlongEdgePercent = _settings.TaskbarPlacementOffsetAlongEdgePercent}

                    TaskbarPlacementManager.ApplyIntentSnapshot(formRef, taskbarIntent)

                    ' The intent is applied first and then repaired, so a saved edge or offset
                    ' that no longer fits the current taskbar is corrected.
                    TaskbarPlacementManager.RepairIfInvalidAfterLayoutChange(formRef)
                Else
                    TaskbarPlacementManager.ApplyIntentSnapshot(formRef, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update all forms' TopMost property 
    ''' Shows "at the desktop"/always-on-top 
    ''' based on the checkbox in the form's context menu.
    ''' </summary>
    ''' <param name="topMost"></param>
    Public Sub SetAllFormsTopMost(topMost As Boolean)
        AlwaysOnTop = topMost

        ' The list is a snapshot because UnregisterForm changes the registry inside the loop.
        For Each frm In GetAllForms.ToList()

            ' Forms without a window handle are dropped from the registry here, not just skipped.
            If frm Is Nothing OrElse frm.IsDisposed OrElse frm.IsHandleCreated = False Then
                UnregisterForm(frm)
                Continue For
            End If

            frm.TopMost = topMost

            If TypeOf frm Is MouseEyesForm Then
                CType(frm, MouseEyesForm).SyncAlwaysOnTopMenuItem()
                CType(frm, MouseEyesForm).ForceTopMost()
            End If

            frm.ValidatePosition()
        Next
    End Sub
#End Region


    Public Sub ShowProfileLibrary()
        Try
            ' Without a FormClosed handler, reuse depends on IsDisposed: a closed library window
            ' is recreated here.
            If _profileLibraryForm Is Nothing OrElse _profileLibraryForm.IsDisposed Then
                _profileLibraryForm = New ProfileLibraryForm()
            End If
            If _profileLibraryForm.WindowState = FormWindowState.Minimized Then
                _profileLibraryForm.WindowState = FormWindowState.Normal
            End If
            _profileLibraryForm.Show()
            _profileLibraryForm.BringToFront()
        Catch ex As Exception
            Trace.WriteLine($"[PROFILE LIBRARY] Failed to open: {ex}")
            MessageBox.Show("Failed to open the Profile Library." & vbCrLf & vbCrLf & ex.Message,
                            "MouseEyes",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub RefreshInstalledProfiles()
        ' The metadata list is cleared before reloading so removed profiles disappear, and the
        ' menus are rebuilt afterwards to show the new list.
        ProfileRegistry.ProfileMetadataList.Clear()
        ProfileRegistry.LoadCustomProfileMetadata()
        RebuildAllContextMenus()
    End Sub


#Region "UI"
    Public Sub ValidateAllFormsPosition()
        For Each form As ProfileCanvasFormAbstract In GetAllForms()
            form.ValidatePosition()
        Next
    End Sub

    Public Sub DisplaySettingsForm(form As ProfileCanvasFormAbstract)

        If TypeOf form Is MouseEyesForm Then
            Dim mouseEyesForm As MouseEyesForm = CType(form, MouseEyesForm)
            ' Create an instance of the settings form
            Dim settingsForm As New Settings With {
            .MinimumHeight = 30,
            .MaximumHeight = 3200,
            .CurrentHeight = mouseEyesForm.Height,
            .ShowBorder = mouseEyesForm.ShowBorder,
            .ShowDots = mouseEyesForm.ShowDots}

            ' Initialize the trackbar value with the current Interval
            settingsForm.trackPointerRefresh.Value = _mouseTimer.Interval
            settingsForm.trackTopMostRefresh.Value = _topMostRefreshTimer.Interval
            settingsForm.trackTopMostRefresh.Enabled = AllowedOnTaskbar
            settingsForm.chkAllowedOnTaskbar.Checked = AllowedOnTaskbar

            settingsForm.PositionNear(mouseEyesForm)

            AddHandler settingsForm.SettingsConfirmed, Sub(result)
                                                           mouseEyesForm.ResizeYourself(result.NewHeight)

                                                           ' Apply user selected values
                                                           _mouseTimer.Interval = CInt(result.PointerRefreshRate)
                                                           _topMostRefreshTimer.Interval = CInt(result.TopMostRefreshRate)
                                                           AllowedOnTaskbar = result.AllowOnTaskbar
                                                           mouseEyesForm.ToggleBorder(result.ShowBorder)
                                                           mouseEyesForm.ShowDots = result.ShowDots

                                                           ShowSplashAtStartup = result.ShowSplashAtStartup
                                                           RunAtWindowsStartup = result.RunAtWindowsStartup

                                                           ' Keep the topmost refresh timer in step with the taskbar setting
                                                           If AllowedOnTaskbar Then
                                                               _topMostRefreshTimer.Start()
                                                           Else
                                                               _topMostRefreshTimer.Stop()
                                                           End If

                                                           ' This runs last so the shared AlwaysOnTop value and
                                                           ' every form's TopMost state reflect the dialog's
                                                           ' choice.
                                                           SetAllFormsTopMost(result.AlwaysOnTop)
                                                       End Sub

            ' The dialog is shown modeless and owned by the MouseEyes form that opened it.
            settingsForm.Show(mouseEyesForm)

        End If
    End Sub

    Public Sub RebuildAllContextMenus()
        ' Rebuild any forms that are profile hosts
        For Each frm As ProfileCanvasFormAbstract In GetAllForms()
            If TypeOf frm Is MouseEyesForm Then
                Dim mouseForm As MouseEyesForm = CType(frm, MouseEyesForm)
                mouseForm.RebuildContextMenu()
            End If
        Next
    End Sub
    Public Sub FlashMainForm()

        If forms.Count = 0 Then Exit Sub

        ' This uses forms(0), which can differ from GetMainForm when the first registered form has
        ' no handle.
        Dim mainForm As MouseEyesForm = TryCast(forms(0), MouseEyesForm)

        If mainForm Is Nothing Then Exit Sub
        If mainForm.IsDisposed Then Exit Sub
        If Not mainForm.Visible Then Exit Sub

        ' Create a temporary flash overlay for the main form
        Try
            ' Any exception is swallowed, so a failed flash is silent.
            Dim flash As New MouseFlashOverlayForm(New Point(), mainForm)
            flash.Show()
        Catch
            ' Intentionally swallow all exceptions — MouseEyes does not show errors
        End Try

    End Sub
    ''' <summary>
    ''' Hidden forms are counted; disposed forms and tour previews are not.
    ''' </summary>
    Public Function GetMouseEyesFormsOpenCount() As Integer
        Dim openCount As Integer = 0
        For Each frm In GetAllForms()

            If TypeOf frm Is MouseEyesForm AndAlso
    Not frm.IsDisposed AndAlso
    Not CType(frm, MouseEyesForm).IsTourPreview Then
                openCount += 1
            End If
        Next
        Return openCount
    End Function

#End Region
#Region "Custom Global Hotkey"
    Public Sub ShutdownGlobalHotkey()
        If hotkeyWindow IsNot Nothing Then
            GlobalHotkeyHelper.UnregisterHotKey(hotkeyWindow.Handle, 9000)
            GlobalHotkeyHelper.UnregisterHotKey(hotkeyWindow.Handle, 9001)
            hotkeyWindow.Dispose()
            hotkeyWindow = Nothing
        End If
    End Sub

    Public Sub OnGlobalHotkeyPressed()
        Dim mainForm As MouseEyesForm = GetMainForm()

        If mainForm Is Nothing Then
            Exit Sub
        End If

        If Not mainForm.IsDisposed AndAlso mainForm.IsHandleCreated Then
            mainForm.CenterMouse()
        End If
    End Sub


    Public Sub OnFlashMouseHotkeyPressed()

        ' Create a temporary flash overlay at the current cursor location
        Try
            Dim flash As New MouseFlashOverlayForm(Cursor.Position, Nothing)
            flash.Show()
        Catch
            ' Intentionally swallow all exceptions (removes Thread Exception Warnings)
            ' MouseEyes is not required to provide application error messages.
        End Try
    End Sub
    Private Function TryRegisterCenterCombo(id As Integer, setting As hotKeyJumpToCenterSetting) As Boolean
        ' Off counts as success without registering anything, so callers can treat it like an
        ' applied setting.
        If setting = hotKeyJumpToCenterSetting.Off Then Return True

        Dim modifiers As Integer

        Select Case setting

            Case hotKeyJumpToCenterSetting.CtrlWinHome
                modifiers = GlobalHotkeyHelper.MOD_CONTROL Or GlobalHotkeyHelper.MOD_WIN

            Case hotKeyJumpToCenterSetting.CtrlAltShiftHome
                modifiers = GlobalHotkeyHelper.MOD_CONTROL Or GlobalHotkeyHelper.MOD_ALT Or GlobalHotkeyHelper.MOD_SHIFT
        End Select

        ' The message window is created lazily because every registration needs its handle.
        If hotkeyWindow Is Nothing Then hotkeyWindow = New HotkeyMessageWindow()

        Return GlobalHotkeyHelper.RegisterHotKey(hotkeyWindow.Handle, id, modifiers, GlobalHotkeyHelper.VK_HOME)
    End Function
    Private Function TryRegisterFlashCombo(id As Integer, setting As hotKeyFlashMouseSetting) As Boolean
        If setting = hotKeyFlashMouseSetting.Off Then Return True

        Dim modifiers As Integer

        Select Case setting
            Case hotKeyFlashMouseSetting.CtrlWinEnd
                modifiers = GlobalHotkeyHelper.MOD_CONTROL Or GlobalHotkeyHelper.MOD_WIN

            Case hotKeyFlashMouseSetting.CtrlAltShiftEnd
                modifiers = GlobalHotkeyHelper.MOD_CONTROL Or GlobalHotkeyHelper.MOD_ALT Or GlobalHotkeyHelper.MOD_SHIFT
        End Select

        If hotkeyWindow Is Nothing Then hotkeyWindow = New HotkeyMessageWindow()
        Return GlobalHotkeyHelper.RegisterHotKey(hotkeyWindow.Handle, id, modifiers, GlobalHotkeyHelper.VK_END)
    End Function
    ''' <summary>
    ''' Apply persisted hotkey settings at startup.  A hotkey already held by
    ''' another application is silently left disabled for this session.
    ''' </summary>
    Public Sub RegisterHotkeysAtStartup()

        ' Ensure the hotkey message window exists before we attempt any
        ' registrations.
        If hotkeyWindow Is Nothing Then
            hotkeyWindow = New HotkeyMessageWindow()
        End If

        ' GetLastWin32Error is read right after the failed registration, before any other native
        ' call.
        If hotkeyJumpToCenter <> hotKeyJumpToCenterSetting.Off Then
            ' Id 9000 is the jump-to-center hotkey and 9001 is flash; ShutdownGlobalHotkey
            ' releases the same ids.
            If Not TryRegisterCenterCombo(9000, hotkeyJumpToCenter) Then
                Trace.WriteLine($"[HOTKEY] Center Mouse hotkey ({hotkeyJumpToCenter}) is already in use by " &
                                 "another application; leaving it disabled for this session. " &
                                 $"GetLastWin32Error={System.Runtime.InteropServices.Marshal.GetLastWin32Error()}")
            End If
            ' If registration fails, leave it disabled rather than spamming
            ' MessageBoxes on every startup when the hotkey is claimed by
            ' a real full-screen application.
        End If

        If hotKeyFlashMouse <> hotKeyFlashMouseSetting.Off Then
            If Not TryRegisterFlashCombo(9001, hotKeyFlashMouse) Then
                Trace.WriteLine($"[HOTKEY] Flash Mouse hotkey ({hotKeyFlashMouse}) is already in use by " &
                                 "another application; leaving it disabled for this session. " &
                                 $"GetLastWin32Error={System.Runtime.InteropServices.Marshal.GetLastWin32Error()}")
            End If

        End If
    End Sub
#End Region

#Region "NEW TryChangeFlash"

    ''' <summary>
    ''' Atomically tries to change the flash hotkey. Registers the new combo
    ''' under a temp ID first so the old combo stays active if registration fails.
    ''' </summary>
    Friend Function TryChangeFlashHotkey(newSetting As hotKeyFlashMouseSetting) As Boolean
        If newSetting = hotKeyFlashMouse Then Return True

        If hotkeyWindow Is Nothing Then hotkeyWindow = New HotkeyMessageWindow()

        ' The probe uses a spare id (9101) so the combo already held under 9001 stays active if
        ' the new one cannot be registered. A False return leaves both the hotkey and the stored
        ' setting unchanged.
        If Not TryRegisterFlashCombo(9101, newSetting) Then Return False
        ' The probe registration is released because the same combo could not be registered a
        ' second time under 9001 while 9101 still holds it. When the new setting is Off, nothing
        ' was registered under 9101.
        If newSetting <> hotKeyFlashMouseSetting.Off Then
            GlobalHotkeyHelper.UnregisterHotKey(hotkeyWindow.Handle, 9101)
        End If

        ' The old combo is released before the new one is registered under the permanent id. When
        ' the new setting is Off, the register call that follows does nothing and the hotkey ends
        ' up disabled.
        GlobalHotkeyHelper.UnregisterHotKey(hotkeyWindow.Handle, 9001)
        TryRegisterFlashCombo(9001, newSetting)
        hotKeyFlashMouse = newSetting
        Return True
    End Function

#End Region

#Region "NEW TryChangeCenter"

    ''' <summary>
    ''' Atomically tries to change the center hotkey. Registers the new combo
    ''' under a temp ID first so the old combo stays active if registration fails.
    ''' </summary>
    Friend Function TryChangeCenterHotkey(newSetting As hotKeyJumpToCenterSetting) As Boolean
        If newSetting = hotkeyJumpToCenter Then Return True

        If hotkeyWindow Is Nothing Then hotkeyWindow = New HotkeyMessageWindow()

        ' This uses the same probe-then-swap order as TryChangeFlashHotkey, with 9100 as the spare
        ' id and 9000 as the permanent one.
        If Not TryRegisterCenterCombo(9100, newSetting) Then Return False
        If newSetting <> hotKeyJumpToCenterSetting.Off Then
            GlobalHotkeyHelper.UnregisterHotKey(hotkeyWindow.Handle, 9100)
        End If

        GlobalHotkeyHelper.UnregisterHotKey(hotkeyWindow.Handle, 9000)
        TryRegisterCenterCombo(9000, newSetting)
        hotkeyJumpToCenter = newSetting
        Return True
    End Function

    ''' <summary>
    ''' Holds the results of atomically applying hotkey settings.
    ''' Each pair indicates whether the hotkey is active and whether
    ''' it fell back to its default (if applicable).
    ''' </summary>
    Public Structure HotkeyUpdateResult
        Public CenterMouseOk As Boolean
        Public FlashMouseOk As Boolean
        Public CenterMouseFellBack As Boolean
        Public FlashMouseFellBack As Boolean
    End Structure

    ''' <summary>
    ''' The numeric values are stored in the settings file and checked against 0..2 in
    ''' InitializeFromSettings. Reordering or renumbering these members changes the meaning of
    ''' existing saved settings.
    ''' </summary>
    Friend Enum hotKeyFlashMouseSetting
        CtrlWinEnd = 0
        CtrlAltShiftEnd = 1
        Off = 2
    End Enum

    ''' <summary>
    ''' This follows the same persistence rule as hotKeyFlashMouseSetting: the values 0, 1 and 2 are
    ''' read back from saved settings.
    ''' </summary>
    Friend Enum hotKeyJumpToCenterSetting
        CtrlWinHome = 0
        CtrlAltShiftHome = 1
        Off = 2
    End Enum
#End Region
#Region "Help Form"
    ''' <summary>
    ''' Opens the MouseEyes Help form in a non-modal browser window.
    ''' The Help sheet is docked adjacent to the specified parent form,
    ''' bounded to the monitor work area, and can be freely moved by the user.
    ''' </summary>
    ''' <param name="parentForm">Optional owner form used to position the Help window.</param>
    Public Sub ShowHelpForm(parentForm As Form, Optional topicAnchor As String = "")
        Dim helpFilePath As String = Path.Combine(Path.Combine(Application.StartupPath, "Help"), HELP_FILE_NAME)

        If _helpForm IsNot Nothing AndAlso Not _helpForm.IsDisposed Then
            ' Window is open — bring it forward and optionally navigate to topic
            _helpForm.BringToFront()
            _helpForm.Activate()
            If Not String.IsNullOrEmpty(topicAnchor) Then
                ' The browser is the only control added to the help form, so it is at index 0.
                Dim wb = TryCast(_helpForm.Controls(0), WebBrowser)
                ' A browser with no page yet (under Mono there is no engine and Url stays Nothing) is
                ' only brought forward.
                If wb IsNot Nothing AndAlso wb.Url IsNot Nothing Then
                    ' Any existing fragment is removed before the new anchor is appended, so
                    ' anchors do not stack.
                    wb.Navigate(wb.Url.ToString.Split("#"c)(0) & "#" & ToPandocAnchor(topicAnchor))
                End If
            End If
            Exit Sub
        End If

        If File.Exists(helpFilePath) Then
            Dim helpUri As String = "file:///" & helpFilePath.Replace("\", "/")
            If Not String.IsNullOrEmpty(topicAnchor) Then
                helpUri &= "#" & ToPandocAnchor(topicAnchor)
            End If
            Dim helpForm As New Form()
            ' Assigning the singleton before Show means a second call made during Show reuses this
            ' window.
            _helpForm = helpForm  ' assign singleton immediately — before Show
            ' Reset singleton when form is actually closed by the user
            AddHandler helpForm.FormClosed, Sub(sender As Object, eArgs As FormClosedEventArgs)
                                                _helpForm = Nothing
                                            End Sub
            helpForm.Text = "MouseEyes Help"
            helpForm.Size = New Size(800, 600)
            helpForm.FormBorderStyle = FormBorderStyle.Sizable
            helpForm.ShowInTaskbar = True
            helpForm.TopMost = False
            helpForm.ControlBox = True
            helpForm.MinimizeBox = True
            helpForm.MaximizeBox = False
            ' assign form location so it dosen't open ontop the main window
            If parentForm IsNot Nothing AndAlso
       Not parentForm.IsDisposed Then

                Const GAP As Integer = 12

                Dim desiredLocation As New Point(
                    parentForm.Right + GAP,
                    parentForm.Top
                )

                Dim workArea As Rectangle =
          Screen.FromControl(parentForm).WorkingArea

                Dim x As Integer = desiredLocation.X
                Dim y As Integer = desiredLocation.Y

                ' Prefer right side; flip left if offscreen
                If x + helpForm.Width > workArea.Right Then
                    x = parentForm.Left - helpForm.Width - GAP
                End If

                ' Clamp vertically
                If y + helpForm.Height > workArea.Bottom Then
                    y = workArea.Bottom - helpForm.Height
                End If

                ' This check runs after the bottom clamp, so a window taller than the work area is
                ' pinned to its top.
                If y < workArea.Top Then
                    y = workArea.Top
                End If

                ' Important so Location property works, not auto-centering
                helpForm.StartPosition = FormStartPosition.Manual

                helpForm.Location = New Point(x, y)
            End If


            Dim browser As New WebBrowser() With {
                .Dock = DockStyle.Fill,
                .Url = New Uri(helpUri)
            }
            helpForm.Controls.Add(browser)
            helpForm.Icon = MouseEyesForm.Icon
            helpForm.Show() ' non-modal
        Else
            MessageBox.Show("Help file not found." & vbCrLf &
                            $"Location: {helpFilePath}",
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Trace.WriteLine("Help not found: " & helpFilePath)
        End If

    End Sub

    Private Function ToPandocAnchor(text As String) As String
        ' Whitespace is turned into hyphens before other characters are stripped. For example, "
        ' Quick Start! " becomes "quick-start".
        text = text.Trim().ToLowerInvariant()

        ' Replace spaces with hyphens
        text = System.Text.RegularExpressions.Regex.Replace(text, "\s+", "-")

        ' Remove characters Pandoc removes
        text = System.Text.RegularExpressions.Regex.Replace(text, "[^a-z0-9\-]", "")

        Return text
    End Function


#End Region
#Region "Layout Safety Net"

    ''' <summary>
    ''' Called after any event that may have moved monitor/taskbar geometry.
    ''' Resets the debounce timer so the reflow fires only after the screen
    ''' has been stable for <see cref="_layoutDebounceTimer"/> milliseconds.
    ''' </summary>
    Friend Sub ScheduleLayoutReflow()
        ' Stopping and restarting the timer restarts its 250 ms countdown. A burst of display or
        ' preference events therefore produces a single reflow 250 ms after the last one.
        _layoutReflowPending = True
        _layoutDebounceTimer.Stop()
        _layoutDebounceTimer.Start()
    End Sub
    Private Sub OnUserPreferenceChanged(sender As Object, e As UserPreferenceChangedEventArgs)
        ScheduleLayoutReflow()
    End Sub

    Private Sub OnSessionSwitch(sender As Object, e As SessionSwitchEventArgs)
        ScheduleLayoutReflow()
    End Sub

    Private Sub OnPowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)
        ' After resume, gauge sampling is reset before the reflow is scheduled.
        If e.Mode = PowerModes.Resume Then
            For Each frm In forms
                For Each d In frm.DrawableControls
                    TryCast(d, CpuNetworkGaugeDrawable)?.ResetSampling()
                Next
            Next
        End If
        ScheduleLayoutReflow()
    End Sub

    Private Sub _layoutDebounceTimer_Tick(sender As Object, e As EventArgs) Handles _layoutDebounceTimer.Tick
        ' The timer is stopped on its first tick so each scheduled reflow runs once.
        _layoutDebounceTimer.Stop()
        If Not _layoutReflowPending Then Exit Sub
        _layoutReflowPending = False

        ' Verify each managed form is still safely on-screen.
        ' FormAbstract.ValidatePosition() is a general guard for ordinary application windows.
        ' MouseEyes forms that intentionally own a taskbar intent are repaired through
        ' TaskbarPlacementManager because legal docked states may live in the lower third
        ' of the screen and should not be treated as violations.
        For Each frm As ProfileCanvasFormAbstract In forms.ToList()
            If frm Is Nothing OrElse frm.IsDisposed OrElse Not frm.IsHandleCreated Then Continue For

            Dim mouseEyesForm = TryCast(frm, MouseEyesForm)
            If mouseEyesForm IsNot Nothing Then
                If TaskbarPlacementManager.HasTaskbarIntent(mouseEyesForm) Then
                    TaskbarPlacementManager.RepairIfInvalidAfterLayoutChange(mouseEyesForm)
                Else
                    mouseEyesForm.ValidatePosition()
                End If
            Else
                frm.ValidatePosition()
            End If
        Next


        ' Invalidate the ExternalWindowScanner cache so it re-fetches on the next
        ' call.  The 2-second TTL handles normal changes, but a monitor dock/undock
        ' completes in under 2 seconds, so we need to force expiry after the screen
        ' has stabilised here in ScheduleLayoutReflow.
        ExternalWindowScanner.Invalidate()
    End Sub
#End Region

    ''' <summary>
    ''' Settings, the moderator configuration and the logs all share the
    ''' LocalApplicationData\MouseEyes folder.
    ''' </summary>
    Private ReadOnly MODERATOR_CONFIG_FILE As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MouseEyes", "MouseEyes.Admin.config")
    Private ReadOnly SETTINGS_FILE As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MouseEyes", "MouseEyesSettings.json")

#Region "Logging"
    ''' <summary>
    ''' The limit is 5 × 1024 × 1024 = 5,242,880 bytes. Rotation is checked only when logging
    ''' starts, so one session can grow the file past this size.
    ''' </summary>
    Private Const MAX_LOG_SIZE_BYTES As Long = 5 * 1024 * 1024  ' 5MB
    Private Const MAX_ARCHIVES As Integer = 5

    ''' <summary>
    ''' Initializes logging with rotation support.
    ''' Keeps last 5 rotated logs.
    ''' </summary>
    Public Sub InitializeLoggingWithRotation()
        Try
            ' Ensure log folder exists (same base folder as settings file)
            Dim baseFolder = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "MouseEyes"
    )

            If Not Directory.Exists(baseFolder) Then
                Directory.CreateDirectory(baseFolder)
            End If

            Dim logFile = Path.Combine(baseFolder, "MouseEyesLog.txt")

            ' Rotate if too large
            RotateLogIfNeeded(logFile, baseFolder)

            ' Reset listeners
            Trace.Listeners.Clear()
            Trace.Listeners.Add(New TextWriterTraceListener(logFile))
            Trace.AutoFlush = True
            Trace.WriteLine($"[ME] [{DateTime.Now}] MouseEyes started.")
        Catch ex As Exception
            Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Rotate log file if it exceeds size limit
    ''' </summary>
    Private Sub RotateLogIfNeeded(logFile As String, logFolder As String)
        Try
            If Not File.Exists(logFile) Then Return

            Dim info = New FileInfo(logFile)
            If info.Length < MAX_LOG_SIZE_BYTES Then Return

            ' File is too big - rotate it
            Dim timestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim rotatedName = Path.Combine(logFolder, $"MouseEyesLog_{timestamp}.txt")

            ' The file is moved before the trace listener opens the log path, so the new listener
            ' starts a fresh file.
            File.Move(logFile, rotatedName)

            ' Cleanup old archives (keep only last 5)
            CleanupOldLogs(logFolder)
        Catch
            ' Ignore rotation errors
        End Try
    End Sub

    ''' <summary>
    ''' Keep only the most recent N rotated logs
    ''' </summary>
    Private Sub CleanupOldLogs(logFolder As String)
        Try
            Dim archives = Directory.GetFiles(logFolder, "MouseEyesLog_*.txt") _
                                .Select(Function(f) New FileInfo(f)) _
                                .OrderByDescending(Function(fi) fi.CreationTimeUtc) _
                                .ToList()

            ' Keep only 5 most recent
            If archives.Count > MAX_ARCHIVES Then
                ' Indices from MAX_ARCHIVES onward are the oldest by creation time; with 8
                ' archives, indices 5, 6 and 7 are deleted.
                For i = MAX_ARCHIVES To archives.Count - 1
                    Try
                        archives(i).Delete()
                    Catch
                        ' ignore locked files
                    End Try
                Next
            End If
        Catch
            ' ignore cleanup errors
        End Try
    End Sub

#End Region

#Region "Moderator Methods"
    ''' <summary>
    ''' Loads the configuration file.
    ''' </summary>
    Friend Sub LoadModeratorConfiguration()

        Try

            If Not File.Exists(MODERATOR_CONFIG_FILE) Then
                Trace.WriteLine("[MODERATOR] Configuration not found.")
                Return
            End If

            Dim json As String = File.ReadAllText(MODERATOR_CONFIG_FILE)

            ' With default options, System.Text.Json matches property names case-sensitively. A
            ' JSON "null" gives Nothing, and malformed JSON throws into the Catch, leaving any
            ' previously loaded configuration in place.
            _moderatorConfig = JsonSerializer.Deserialize(Of ModeratorConfig)(json)

            If _moderatorConfig Is Nothing Then
                Trace.WriteLine("[MODERATOR] Failed to parse configuration.")
                Return
            End If

        Catch ex As Exception
            Trace.WriteLine($"[MODERATOR] Failed to load configuration: {ex}")
        End Try

    End Sub

#End Region

End Class
