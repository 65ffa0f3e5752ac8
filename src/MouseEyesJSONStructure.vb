' Serializable record of the window, timer, hotkey, trial and taskbar-placement settings that the
' settings repository reads from and writes to the JSON settings file.
Imports System.Text.Json.Serialization

Public Class MouseEyesJSONStructure

    Public Property MouseTimerInterval As Integer

    Public Property TopMostRefreshTimerInterval As Integer

    Public Property AllowedOnTaskbar As Boolean

    Public Property alwaysOnTop As Boolean

    Public Property FormLocation As Point

    Public Property FormSize As Size

    Public Property Version As String

    Public Property LastProfileID As String
    Public Property HotkeyJumpToCenter As Integer
    Public Property HotkeyFlashMouse As Integer

    ''' <summary>
    ''' Plain copy of the trial start. Loading requires it to be present and not MinValue, then
    ''' overwrites it with the value decrypted from UserPreferences.
    ''' </summary>
    Public Property TrialStartUtc As DateTime?
    ''' <summary>
    ''' Holds the Base64, DPAPI-protected trial start rather than general preferences.
    ''' </summary>
    Public Property UserPreferences As String
    Public Property ShowSplashAtStartup As Boolean?
    Public Property RunAtWindowsStartup As Boolean?
    Public Property InstallationStamp As String
    ''' <summary>
    ''' These three are set only while placement is over the taskbar and are null otherwise, so they
    ''' drop out of the saved JSON.
    ''' </summary>
    Public Property TaskbarPlacementMode As Integer?
    Public Property TaskbarPlacementEdge As Integer?
    Public Property TaskbarPlacementOffsetAlongEdgePercent As Double?
    Public Property HasSeenFirstRunExperience As Boolean?

    Public Property DebugWindowFiltering As Integer?


End Class
