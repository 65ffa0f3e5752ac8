' Downloads a zip package from a URL into a scratch folder under the system temp path, extracts it
' there, and installs one profile into a subfolder of the user's Documents folder. The first
' top-level JSON file names the profile, and that name also selects the asset folder that must sit
' beside it in the package. Installation refuses to replace an existing profile JSON or asset
' folder, and the scratch folder is removed once every step has succeeded.
Imports System.IO
Imports System.Net.Http
Imports System.IO.Compression

Public Class ProfileInstaller
    Private ReadOnly DocumentsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MouseEyes")
    Private ReadOnly TempPath As String = Path.Combine(Path.GetTempPath(), "MouseEyesDownload")

    ''' <summary>
    ''' Recursively mirrors sourceDir into targetDir, creating folders as needed and overwriting
    ''' files of the same name at each level.
    ''' </summary>
    Private Sub CopyDirectory(sourceDir As String, targetDir As String)
        Directory.CreateDirectory(targetDir)
        For Each sourceFile In Directory.GetFiles(sourceDir)
            Dim targetFile = Path.Combine(targetDir, Path.GetFileName(sourceFile))
            File.Copy(sourceFile, targetFile, True)
        Next
        For Each subdir In Directory.GetDirectories(sourceDir)
            Dim targetSubdir = Path.Combine(targetDir, Path.GetFileName(subdir))
            CopyDirectory(subdir, targetSubdir)
        Next
    End Sub

    ' Installs a profile from a downloaded Zip file
    Public Async Function InstallProfileAsync(downloadUrl As String) As Task
        ' Clean up any previous attempts
        If Directory.Exists(TempPath) Then Directory.Delete(TempPath, True)
        ' The zip is saved inside the same folder it is extracted into, so the scratch folder
        ' holds the package file alongside its contents.
        Directory.CreateDirectory(TempPath)

        ' Download the file
        Dim zipFilePath = Path.Combine(TempPath, "profile.zip")
        Using httpClient As New HttpClient()
            Dim data = Await httpClient.GetByteArrayAsync(downloadUrl)
            File.WriteAllBytes(zipFilePath, data)
        End Using

        ' Extract the file
        ZipFile.ExtractToDirectory(zipFilePath, TempPath)

        ' Locate profile JSON file (assume at most one profile per zip)
        Dim jsonFiles = Directory.GetFiles(TempPath, "*.json", SearchOption.TopDirectoryOnly)
        If jsonFiles.Length = 0 Then Throw New Exception("Profile JSON not found in package.")
        Dim profileJsonPath = jsonFiles(0)
        ' For a package containing "Happy.json", the profile is installed as Happy.json plus a
        ' Happy asset folder.
        Dim profileName = Path.GetFileNameWithoutExtension(profileJsonPath)
        Dim targetJsonPath = Path.Combine(DocumentsPath, profileName & ".json")
        Dim targetAssetFolder = Path.Combine(DocumentsPath, profileName)

        ' If already installed, throw error instead of silent overwrite
        If File.Exists(targetJsonPath) OrElse Directory.Exists(targetAssetFolder) Then
            Throw New Exception("Profile already exists. User must resolve conflict before installing.")
        End If

        ' Install
        Directory.CreateDirectory(DocumentsPath)
        File.Copy(profileJsonPath, targetJsonPath)

        ' Check for asset folder
        Dim tempAssetFolder = Path.Combine(TempPath, profileName)
        ' The asset folder must be a top-level folder named exactly like the JSON file without its
        ' extension.
        If Directory.Exists(tempAssetFolder) Then
            CopyDirectory(tempAssetFolder, targetAssetFolder)
        Else
            Throw New Exception("Profile asset folder not found.")
        End If

        ' Cleanup
        Directory.Delete(TempPath, True)
    End Function

End Class
