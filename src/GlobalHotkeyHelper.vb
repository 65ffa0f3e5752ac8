' Holds Win32 constants and user32 imports for registering and unregistering system-wide hotkeys
' and for moving the cursor.
Imports System.Runtime.InteropServices

Friend Module GlobalHotkeyHelper

    ''' <summary>
    ''' A registered window receives this message when one of its hotkeys is pressed, with the
    ''' hotkey id in wParam.
    ''' </summary>
    Public Const WM_HOTKEY As Integer = &H312

    ' Modifiers
    Public Const MOD_CONTROL As Integer = &H2
    ''' <summary>
    ''' Modifier flags are separate bits, so they combine with Or, e.g. MOD_CONTROL Or MOD_ALT gives
    ''' &amp;H3.
    ''' </summary>
    Public Const MOD_ALT As Integer = &H1
    Public Const MOD_SHIFT As Integer = &H4
    Public Const MOD_WIN As Integer = &H8

    ' Virtual-key codes of the hotkeys
    Public Const VK_END As Integer = &H23
    Public Const VK_HOME As Integer = &H24

    ''' <summary>
    ''' Each registration on a window needs its own id so that WM_HOTKEY can tell them apart.
    ''' </summary>
    Public Const HOTKEY_ID As Integer = 9000
    Public Const HOTKEY_ID_FLASH_MOUSE As Integer = 9001
    Public Const HOTKEY_ID_TEST_CENTER As Integer = 9100
    Public Const HOTKEY_ID_TEST_FLASH As Integer = 9101

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a registration failed.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Public Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Public Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function SetCursorPos(X As Integer, Y As Integer) As Boolean
    End Function

End Module
