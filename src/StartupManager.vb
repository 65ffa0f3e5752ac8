' Manages a per-user Windows autostart entry through one named value under the current user's Run
' registry key. SetEnabled either writes the quoted path of the running executable, plus optional
' arguments, or removes the value. The query methods read the raw command back, pull the
' executable path out with ExtractExePath, and then compare it with CurrentExePath or check that
' the file still exists. CleanupIfStalePointer pairs the stale check with Remove.
Option Strict On
Option Explicit On

Imports System.IO
Imports Microsoft.Win32

Public NotInheritable Class StartupManager

    Private Const RUN_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const VALUE_NAME As String = "MouseEyes"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tries each source in turn; an exception or a blank result falls through to the next, and the
    ''' executing assembly's location is the unguarded last answer.
    ''' </summary>
    Public Shared Function CurrentExePath() As String

        Try
            Dim p = Reflection.Assembly.GetEntryAssembly()?.Location
            If Not String.IsNullOrWhiteSpace(p) Then Return p
        Catch
        End Try

        Try
            Dim p = Application.ExecutablePath
            If Not String.IsNullOrWhiteSpace(p) Then Return p
        Catch
        End Try

        Try
            Dim p = Process.GetCurrentProcess().MainModule.FileName
            If Not String.IsNullOrWhiteSpace(p) Then Return p
        Catch
        End Try

        Return Reflection.Assembly.GetExecutingAssembly().Location

    End Function

    ''' <summary>
    ''' Returns an empty string rather than Nothing when the key or value is missing or the value is
    ''' not a string, so callers only need a blank check.
    ''' </summary>
    Public Shared Function GetRunValueRaw() As String
        Using key = Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=False)
            If key Is Nothing Then Return ""
            Dim value = TryCast(key.GetValue(VALUE_NAME), String)
            If value Is Nothing Then Return ""
            Return value
        End Using
    End Function

    Public Shared Function IsEnabledForThisInstall() As Boolean
        Dim raw = GetRunValueRaw()
        If String.IsNullOrWhiteSpace(raw) Then Return False

        Dim exePathInReg = ExtractExePath(raw)
        If String.IsNullOrWhiteSpace(exePathInReg) Then Return False

        ' The entry counts as enabled only if it launches this exact executable; an entry left by
        ' a copy elsewhere returns False.
        Return PathsEqual(exePathInReg, CurrentExePath())
    End Function

    Public Shared Function IsStalePointerPresent() As Boolean
        Dim raw = GetRunValueRaw()
        If String.IsNullOrWhiteSpace(raw) Then Return False

        Dim exePathInReg = ExtractExePath(raw)
        If String.IsNullOrWhiteSpace(exePathInReg) Then Return False

        ' A value that names a file no longer on disk is reported as stale.
        Return Not File.Exists(exePathInReg)
    End Function

    Public Shared Sub CleanupIfStalePointer()
        If IsStalePointerPresent() Then Remove()
    End Sub

    Public Shared Sub SetEnabled([enable] As Boolean, Optional arguments As String = "")
        If enable Then
            Dim command = Quote(CurrentExePath())
            If Not String.IsNullOrWhiteSpace(arguments) Then
                command &= " " & arguments.Trim()
            End If
            ' CreateSubKey opens the key or creates it when absent, so enabling also works when
            ' the Run key does not exist yet.
            Using key = Registry.CurrentUser.CreateSubKey(RUN_KEY, writable:=True)
                key.SetValue(VALUE_NAME, command, RegistryValueKind.String)
            End Using
        Else
            Remove()
        End If
    End Sub

    Public Shared Sub Remove()
        Using key = Registry.CurrentUser.OpenSubKey(RUN_KEY, writable:=True)
            If key Is Nothing Then Return
            Dim names = key.GetValueNames()
            ' The name check is case-insensitive, and DeleteValue is told not to throw if the
            ' value is already gone.
            If names.Any(Function(n) String.Equals(n, VALUE_NAME, StringComparison.OrdinalIgnoreCase)) Then
                key.DeleteValue(VALUE_NAME, throwOnMissingValue:=False)
            End If
        End Using
    End Sub

    Private Shared Function Quote(ByVal p As String) As String
        If String.IsNullOrWhiteSpace(p) Then Return """"""""
        ' Wrapping in quotes keeps a path containing spaces as one token, e.g. C:\My App\x.exe
        ' becomes "C:\My App\x.exe"; a path already quoted is left unchanged.
        If p.StartsWith("""", StringComparison.Ordinal) AndAlso p.EndsWith("""", StringComparison.Ordinal) Then Return p
        Return $"""{p}"""
    End Function

    Private Shared Function ExtractExePath(ByVal commandLine As String) As String
        commandLine = commandLine.Trim()
        ' For "C:\My App\x.exe" --min, the text between the first two quotes, C:\My App\x.exe, is
        ' returned.
        If commandLine.StartsWith("""", StringComparison.Ordinal) Then
            Dim closing = commandLine.IndexOf(""""c, 1)
            If closing > 1 Then Return commandLine.Substring(1, closing - 1)
        End If
        ' An unquoted command is cut at the first space, so C:\App\x.exe --min gives C:\App\x.exe.
        Dim sp = commandLine.IndexOf(" "c)
        If sp > 0 Then Return commandLine.Substring(0, sp)
        Return commandLine
    End Function

    Private Shared Function PathsEqual(ByVal a As String, ByVal b As String) As Boolean
        Try
            ' GetFullPath resolves relative parts and trailing separators are trimmed before a
            ' case-insensitive compare; if normalising throws, the raw strings are compared
            ' instead.
            Dim na = Path.GetFullPath(a).TrimEnd(Path.DirectorySeparatorChar)
            Dim nb = Path.GetFullPath(b).TrimEnd(Path.DirectorySeparatorChar)
            Return String.Equals(na, nb, StringComparison.OrdinalIgnoreCase)
        Catch
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function
End Class
