' Central place for the file locations that the settings and licensing code uses. Per-user
' settings live under local application data, and a license file and installation stamp shared by
' all users live under common application data. A public certificate sits beside the executable.
' Each property rebuilds its path on every read, and none of them creates directories.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Security.Cryptography
Imports System.Text.Json

Public Module MouseEyesPaths
    Public ReadOnly Property SettingsFilePath As String
        Get
            Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "MouseEyes",
            "MouseEyesSettings.json")
        End Get
    End Property

    Public ReadOnly Property ProgramDataLicensePath As String
        Get
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "MouseEyes", "license.lic")
        End Get
    End Property
    Public ReadOnly Property PublicCertPath As String
        Get
            Return Path.Combine(Application.StartupPath, "license_public.cer")
        End Get
    End Property

    ''' <summary>
    ''' The settings repository reads this file when building defaults, so its trimmed text becomes
    ''' the InstallationStamp.
    ''' </summary>
    Public ReadOnly Property ProgramDataInstallationStampPath As String
        Get
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "MouseEyes",
                "installation.txt")
        End Get
    End Property

End Module
