' Packs a user profile into a temporary zip in the layout that InstallProfileZip extracts:
' <id>.json at the root, and the files from the <id> folder under <id>/. The caller gets back the
' temp path and is responsible for the file from then on.
Imports System.IO
Imports System.IO.Compression

Public NotInheritable Class ProfilePackageBuilder

    Public Sub New()

    End Sub

    Public Shared Function BuildProfileZip(profileId As String) As String
        Dim profilesRoot As String = ProfileRegistry.GetUserProfilesRoot()

        Dim jsonPath As String = Path.Combine(profilesRoot, profileId & ".json")
        If Not File.Exists(jsonPath) Then
            Throw New FileNotFoundException("Profile JSON not found.", jsonPath)
        End If

        Dim profileFolder As String = Path.Combine(profilesRoot, profileId)
        ' The GUID suffix keeps repeated builds of the same id from colliding.
        Dim tempZip As String = Path.Combine(Path.GetTempPath(), profileId & "_" & Guid.NewGuid().ToString("N") & ".zip")

        Using zip As ZipArchive = ZipFile.Open(tempZip, ZipArchiveMode.Create)
            zip.CreateEntryFromFile(jsonPath, Path.GetFileName(jsonPath))
            zip.CreateEntry(profileId & "/")

            If Directory.Exists(profileFolder) Then
                For Each filePath As String In Directory.GetFiles(profileFolder, "*.*", SearchOption.AllDirectories)
                    Dim relativePath As String =
                        filePath.Substring(profilesRoot.TrimEnd(Path.DirectorySeparatorChar).Length + 1).Replace("\", "/")
                    zip.CreateEntryFromFile(filePath, relativePath)
                Next
            End If
        End Using

        Return tempZip
    End Function

End Class
