' Keeps one shared in-memory list of eye profiles drawn from two sources: profiles built in code
' and custom profiles deserialized from JSON files in the user's Documents\MouseEyes folder. Each
' loader first removes only its own kind, chosen by IsCustom, so LoadBuiltInProfiles and
' LoadCustomProfileMetadata can be rerun in either order without duplicating entries. Loading
' custom profiles also fills a metadata list that maps each Id to its file path. LoadProfileById
' reads through that list, so it returns Nothing for every id until LoadCustomProfileMetadata has
' run, while GetProfileById searches only the in-memory list.
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class ProfileRegistry
    ''' <summary>
    ''' ReadOnly fixes only the reference; both loaders add to and remove from this list in place,
    ''' and lookups return the first entry whose Id matches.
    ''' </summary>
    Public Shared ReadOnly Profiles As List(Of EyeProfileStructure) = New List(Of EyeProfileStructure)()

    ''' <summary>
    ''' Rebuilds the five built-in profiles with fixed ids on every call, leaving custom entries in
    ''' place.
    ''' </summary>
    Public Shared Sub LoadBuiltInProfiles()
        ' Remove any built-in profiles to refresh
        Profiles.RemoveAll(Function(p) Not p.IsCustom)
        ' Two Eyes Profile (built-in)
        Profiles.Add(New EyeProfileStructure() With {
            .Id = "two_eyes",
            .Name = "Two Eyes",
            .Type = ProfileType.Eyes,
            .IsCustom = False,
            .Description = "Default profile with two eyes.",
            .ProfileWidthPercentage = 2.1,
            .Controls = New List(Of ControlDefinition)() From {
                New ControlDefinition() With {.ID = "left_eye", .Type = ControlType.Eye, .Position = New Point(10, 10), .Size = New Size(80, 80), .ZOrder = 1},
                New ControlDefinition() With {.ID = "right_eye", .Type = ControlType.Eye, .Position = New Point(100, 10), .Size = New Size(80, 80), .ZOrder = 1}
            }
        })

        ' Single Eye Profile (built-in)
        Profiles.Add(New EyeProfileStructure() With {
            .Id = "single_eye",
            .Name = "Single Eye",
            .Type = ProfileType.Eyes,
            .IsCustom = False,
            .Description = "One eye with a pupil that looks at the mouse's location.",
            .ProfileWidthPercentage = 1,
            .Controls = New List(Of ControlDefinition)() From {
                New ControlDefinition() With {.ID = "eye", .Type = ControlType.Eye, .Position = New Point(10, 10), .Size = New Size(80, 80), .ZOrder = 1}
            }
        })

        ' Pointer Profile (built-in)
        Profiles.Add(New EyeProfileStructure() With {
            .Id = "pointer",
            .Name = "Pointer",
            .Type = ProfileType.Pointer,
            .IsCustom = False,
            .Description = "Graphic with one end that points to the mouse's location.",
            .ProfileWidthPercentage = 1,
            .Controls = New List(Of ControlDefinition)() From {
                New ControlDefinition() With {.ID = "pointer", .Type = ControlType.SmartGraphic, .Position = New Point(10, 10), .Size = New Size(200, 200), .Anchor = New Point(50, 50), .IsPointer = True, .ZOrder = 1}
            }
        })

        ' Desktop Map Profile (built-in)
        Profiles.Add(New EyeProfileStructure() With {
            .Id = "desktop_map",
            .Name = "MouseMap",
            .Type = ProfileType.DesktopMap,
            .IsCustom = False,
            .Description = "Map of desktop with a dot at the mouse's location.",
            .ProfileWidthPercentage = 1,
            .Controls = New List(Of ControlDefinition)() From {
                New ControlDefinition() With {.ID = "desktop_map_control", .Type = ControlType.DesktopMap, .Position = New Point(0, 0), .Size = New Size(300, 150), .ZOrder = 0, .ShowMouseDot = True}
            }
        })

        ' CPU & Network Profile (built-in)
        Profiles.Add(New EyeProfileStructure() With {
            .Id = "cpu_network",
            .Name = "CPU & Network",
            .Type = ProfileType.Custom,
            .IsCustom = False,
            .Description = "Shows CPU utilization (%) and aggregated network throughput.",
            .ProfileWidthPercentage = 1.4,
            .DesignHeight = 150,
            .ScaleWithForm = True,
            .Controls = New List(Of ControlDefinition)() From {
                New ControlDefinition() With {.ID = "cpu_net_gauge", .Type = ControlType.CpuNetworkGauge, .Position = New Point(10, 10), .Size = New Size(220, 90), .ZOrder = 1, .RefreshMs = 1000}
            }
        })
    End Sub

    ''' <summary>
    ''' Holds entries for custom profiles only, filled in step with Profiles so that each custom Id
    ''' can be traced back to its source file.
    ''' </summary>
    Public Shared ReadOnly ProfileMetadataList As List(Of ProfileMetadata) = New List(Of ProfileMetadata)()

    ''' <summary>
    ''' Reads only the *.json files directly in the user root, not in subfolders, and rebuilds both
    ''' the metadata list and the custom part of Profiles from scratch.
    ''' </summary>
    Public Shared Sub LoadCustomProfileMetadata()
        ProfileMetadataList.Clear()
        ' Remove previously loaded custom profiles
        Profiles.RemoveAll(Function(p) p.IsCustom)

        Dim userRoot As String = GetUserProfilesRoot()
        If Directory.Exists(userRoot) Then
            For Each profileFile In Directory.GetFiles(userRoot, "*.json")
                ' Any read or parse failure, including a file whose Controls list is missing so
                ' that Any throws, skips that file silently and moves on to the next.
                Try
                    Dim json As String = File.ReadAllText(profileFile)
                    ' Property names match regardless of case, and enum values are read from their
                    ' string names.
                    Dim options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                    options.Converters.Add(New JsonStringEnumConverter())
                    Dim profile = JsonSerializer.Deserialize(Of EyeProfileStructure)(json, options)
                    If profile IsNot Nothing Then
                        ' Skip legacy/locked custom profiles that use built-in controls
                        If profile.Controls.Any(Function(c) c.Type = ControlType.DesktopMap OrElse c.Type = ControlType.CpuNetworkGauge) Then
                            Continue For
                        End If
                        profile.IsCustom = True
                        ' The Name and Id stored in the JSON are replaced by the file name, so
                        ' Cat.json gets Id "Cat"; a file named pointer.json would share the
                        ' built-in Id "pointer", and GetProfileById returns whichever was added
                        ' first.
                        profile.Name = Path.GetFileNameWithoutExtension(profileFile)
                        profile.Id = profile.Name
                        Profiles.Add(profile)
                        ProfileMetadataList.Add(New ProfileMetadata With {
                        .Id = profile.Id,
                        .Name = profile.Name,
                        .Description = profile.Description,
                        .FilePath = profileFile
                    })
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lightweight record of a custom profile; LoadProfileById uses FilePath to read the profile
    ''' again.
    ''' </summary>
    Public Class ProfileMetadata
        Public Property Id As String
        Public Property Name As String
        Public Property Description As String
        Public Property FilePath As String
    End Class

    ''' <summary>
    ''' Deserializes the file again on each call, so the caller gets a new instance separate from
    ''' the one held in Profiles; it returns Nothing for an unknown id, an unreadable file, null
    ''' JSON or a blocked profile.
    ''' </summary>
    Public Shared Function LoadProfileById(profileId As String) As EyeProfileStructure
        Dim meta = ProfileMetadataList.FirstOrDefault(Function(p) p.Id = profileId)
        If meta Is Nothing Then Return Nothing
        Try
            Dim json As String = File.ReadAllText(meta.FilePath)
            Dim options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
            options.Converters.Add(New JsonStringEnumConverter())
            Dim profile = JsonSerializer.Deserialize(Of EyeProfileStructure)(json, options)
            If profile Is Nothing Then Return Nothing
            profile.IsCustom = True
            profile.Name = Path.GetFileNameWithoutExtension(meta.FilePath)
            profile.Id = profile.Name
            ' Block custom profiles with Desktop Map/CPU Network controls
            If profile.Type = ProfileType.Custom AndAlso profile.Controls.Any(
            Function(c) c.Type = ControlType.DesktopMap OrElse c.Type = ControlType.CpuNetworkGauge) Then
                ' The loader already left out files with these controls whatever their Type, so
                ' this check matters only if the file changed on disk after the metadata list was
                ' built.
                Return Nothing
            End If
            ' DO NOT OFFSET child control positions here.
            ' Positions are stored globally in the JSON and should be used as-is.
            Dim baseDir = Path.Combine(GetUserProfilesRoot(), profile.Name)
            ' Relative image paths are resolved against a subfolder named after the profile, so
            ' pupil.png in Cat.json becomes Documents\MouseEyes\Cat\pupil.png; Path.Combine keeps
            ' an already rooted path unchanged.
            For Each control In profile.Controls
                If Not String.IsNullOrEmpty(control.ImagePath) Then
                    control.ImagePath = Path.Combine(baseDir, control.ImagePath)
                End If
                control.Position = control.Position
            Next
            Return profile
        Catch ex As Exception
            ' Every failure collapses to Nothing, so callers can't tell a missing file from a
            ' corrupt one.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks only in memory and never touches disk; it returns Nothing when no profile has this Id.
    ''' </summary>
    Public Shared Function GetProfileById(id As String) As EyeProfileStructure
        Return Profiles.FirstOrDefault(Function(p) p.Id = id)
    End Function

    Public Shared Function GetUserProfilesRoot() As String
        ' ProfileSeeding uses the same root, so seeded files land where the loaders read them.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MouseEyes")
    End Function
End Class
