Option Strict On
Option Explicit On

Imports System.Windows.Forms

Public Class HotkeyMessageWindow
    Inherits NativeWindow
    Implements IDisposable

    ''' <summary>
    ''' Handle-only window with default CreateParams. It is never shown and exists so WM_HOTKEY has
    ''' a target.
    ''' </summary>
    Public Sub New()
        Dim cp As New CreateParams() With {.Caption = ""}
        ' Create an invisible window handle so that we get a Windows message loop to handle hotkey windows messages
        Me.CreateHandle(cp)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_HOTKEY
        If m.Msg = 786 Then
            ' These ids must match the ids the hotkeys were registered with. Any other id falls
            ' through to default processing.
            Select Case m.WParam.ToInt32()
                Case 9000 ' global hotkey
                    MouseEyesManager.Instance.OnGlobalHotkeyPressed()
                    Return
                Case 9001 ' flash mouse hotkey
                    MouseEyesManager.Instance.OnFlashMouseHotkeyPressed()
                    Return
            End Select
        End If
        ' Process the message normally
        MyBase.WndProc(m)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Me.DestroyHandle()
        Catch ex As InvalidCastException
            ' Mono's X11 driver can only destroy a Control's window; let go of the handle instead
            Me.ReleaseHandle()
        End Try
    End Sub
End Class
