' Copies profile JSON files and their per-profile image folders from a machine-wide ProgramData
' folder into the user's profile folder without ever overwriting an existing file. It writes a
' marker file only when something was copied. All paths are fixed once when the module
' initializes, and the user root comes from ProfileRegistry so that the registry finds the copies.
' The copy runs in full on every call, so a seeded file that the user deleted is copied back the
' next time.
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection

Friend Module ProfileSeeding
    Private ReadOnly ProgramDataRoot As String =
        Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "MouseEyes", "Profiles")

    ''' <summary>
    ''' Evaluated once at module initialization, so the path stays fixed for the life of the
    ''' process.
    ''' </summary>
    Private ReadOnly UserProfilesRoot As String = ProfileRegistry.GetUserProfilesRoot()

    Private ReadOnly SeedMarkerPath As String =
        Path.Combine(UserProfilesRoot, ".seeded")

    ''' <summary>
    ''' Searches all subdirectories, unlike the registry's top-level read; any I/O error makes it
    ''' report False.
    ''' </summary>
    Private Function UserHasProfiles() As Boolean
        Try
            If File.Exists(SeedMarkerPath) Then Return True
            If Directory.Exists(UserProfilesRoot) AndAlso
            Directory.EnumerateFiles(UserProfilesRoot, "*.json", SearchOption.AllDirectories).Any() Then
                Return True
            End If
        Catch
            ' Ignore
        End Try
        Return False
    End Function

    Public Sub SeedUserProfilesFromProgramDataIfNeeded()
        ' A failure stops seeding partway: files already copied stay in place and no marker is
        ' written.
        Try
            ' If the source folder does not exist, nothing to seed
            If Not Directory.Exists(ProgramDataRoot) Then Return

            ' Always ensure the user profiles directory exists
            Directory.CreateDirectory(UserProfilesRoot)

            ' Becomes True once at least one file is copied, which is what triggers writing the
            ' marker.
            Dim seeded As Boolean = False

            ' Copy any missing profiles and their image folders
            For Each sourceFile In Directory.EnumerateFiles(ProgramDataRoot, "*.json", SearchOption.TopDirectoryOnly)
                Dim fileName As String = Path.GetFileName(sourceFile)
                Dim profileName As String = Path.GetFileNameWithoutExtension(sourceFile)
                Dim destFile As String = Path.Combine(UserProfilesRoot, fileName)

                ' Copy the JSON file if it doesn't exist in the user folder
                If Not File.Exists(destFile) Then
                    File.Copy(sourceFile, destFile)
                    seeded = True
                End If

                ' Copy the profile's image folder, if it exists at source
                Dim sourceImageFolder As String = Path.Combine(ProgramDataRoot, profileName)
                If Directory.Exists(sourceImageFolder) Then
                    Dim userImageFolder As String = Path.Combine(UserProfilesRoot, profileName)
                    Directory.CreateDirectory(userImageFolder)
                    For Each imgFile In Directory.EnumerateFiles(sourceImageFolder, "*", SearchOption.AllDirectories)
                        ' Strips the source folder prefix and the leading separator, so
                        ' ...\Profiles\Cat\eyes\pupil.png gives eyes\pupil.png, which is then
                        ' rebuilt under the user's Cat folder.
                        Dim relPath As String = imgFile.Substring(sourceImageFolder.Length).TrimStart(Path.DirectorySeparatorChar)
                        Dim destImgFile As String = Path.Combine(userImageFolder, relPath)
                        ' Nested folders must exist before File.Copy can write into them.
                        Directory.CreateDirectory(Path.GetDirectoryName(destImgFile))
                        If Not File.Exists(destImgFile) Then
                            File.Copy(imgFile, destImgFile)
                            seeded = True
                        End If
                    Next
                End If
            Next

            ' After seeding, write a marker file
            If seeded Then
                ' The marker is rewritten with the current time whenever anything new was copied.
                File.WriteAllText(SeedMarkerPath, $"Seeded {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            End If
        Catch ex As Exception
            ' Do not interrupt app startup
        End Try
    End Sub

End Module
