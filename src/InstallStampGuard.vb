Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' Enforces the installer-owned uninstall/reinstall boundary for user data under
''' LocalApplicationData\MouseEyes.
''' When the installation stamp in ProgramData differs from the stamp stored in the settings file
''' (or the settings stamp is missing), the per-user tree is discarded and default settings are recreated.
''' </summary>
Public Module InstallStampGuard

    ''' <summary>
    ''' Case-insensitive so the stamp is still found if the settings file uses different
    ''' property casing.
    ''' </summary>
    Private ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = False
    }

    ''' <summary>
    ''' Removes the <c>MouseEyes/</c> LocalApplicationData tree only when the machine stamp is set
    ''' and disagrees with the settings stamp - keeps recovery strictly per-installation.
    ''' </summary>
    Public Sub EnforceFreshUserDataForCurrentInstall()
        Dim machineStamp As String = ReadProgramDataInstallationStamp()
        ' Without a machine stamp (missing or unreadable file) nothing is wiped, so a failed
        ' read never deletes user data.
        If String.IsNullOrWhiteSpace(machineStamp) Then Return

        Dim localAppMouseEyesRoot As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "MouseEyes")

        Dim settingsStamp As String = ReadSettingsInstallationStamp(MouseEyesPaths.SettingsFilePath)

        ' A missing settings stamp counts as a mismatch, so unreadable or malformed settings
        ' also trigger the wipe. Both sides are trimmed and compared ordinally, so whitespace
        ' never triggers a wipe but case does.
        If String.IsNullOrWhiteSpace(settingsStamp) _
            OrElse Not String.Equals(settingsStamp.Trim(), machineStamp.Trim(), StringComparison.Ordinal) Then
            DeleteDirectoryTreeBestEffort(localAppMouseEyesRoot)
            ' The defaults get the same trimmed stamp the comparison used, so the next launch
            ' finds a match.
            MouseEyesSettingsRepository.CreateDefaultsWithInstallStamp(machineStamp.Trim())
        End If
    End Sub

    Private Function ReadProgramDataInstallationStamp() As String
        Dim p As String = MouseEyesPaths.ProgramDataInstallationStampPath
        Try
            If Not File.Exists(p) Then Return ""
            Return File.ReadAllText(p, Encoding.UTF8).Trim()
        Catch
            Return ""
        End Try
    End Function

    Private Function ReadSettingsInstallationStamp(settingsPath As String) As String
        Try
            If Not File.Exists(settingsPath) Then Return ""
            Dim jsonText As String = File.ReadAllText(settingsPath, Encoding.UTF8)
            If String.IsNullOrWhiteSpace(jsonText) Then Return ""
            Dim s As MouseEyesJSONStructure = JsonSerializer.Deserialize(Of MouseEyesJSONStructure)(jsonText, JsonOptions)
            If s Is Nothing Then Return ""
            Return If(s.InstallationStamp, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    Private Sub DeleteDirectoryTreeBestEffort(folderPath As String)
        If String.IsNullOrWhiteSpace(folderPath) Then Return
        ' Up to 5 tries with 120 ms between them (at most 600 ms of waiting) to ride out short
        ' file locks. If every try fails, the tree is left in place and no error is raised. A
        ' missing folder counts as success.
        For attempt As Integer = 1 To 5
            Try
                If Directory.Exists(folderPath) Then
                    Directory.Delete(folderPath, recursive:=True)
                End If
                Exit For
            Catch
                Threading.Thread.Sleep(120)
            End Try
        Next
    End Sub

End Module
