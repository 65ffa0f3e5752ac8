' Talks to a remote profile library over HTTP and installs profile packages into the user's
' profile folder. Every call uses one shared HttpClient and the shared API_BASE_URL, so changing
' that field redirects all later requests. Listing and uploading send no key. The pending-profile
' list, download, approve and reject calls are built by CreateModeratorRequest, which attaches the
' manager's API key as an X-Admin-Key header. InstallProfileZip unpacks an archive locally and
' then has the manager refresh its installed profiles.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Json


Public NotInheritable Class ProfileLibraryService

    ' The profile server's address; the environment variable MOUSEEYES_PROFILE_LIBRARY_URL overrides it.
    Public Shared API_BASE_URL As String = If(Environment.GetEnvironmentVariable("MOUSEEYES_PROFILE_LIBRARY_URL"), "https://profiles-api.example")

    ''' <summary>
    ''' One client is shared by every method here and is never disposed.
    ''' </summary>
    Private Shared ReadOnly _client As New HttpClient()

    ''' <summary>
    ''' Joins relativeUrl to API_BASE_URL as plain text, so callers pass paths that begin with a
    ''' slash. Callers dispose the returned request through Using.
    ''' </summary>
    Private Shared Function CreateModeratorRequest(
    method As HttpMethod,
    relativeUrl As String
) As HttpRequestMessage

        Dim req As New HttpRequestMessage(
        method,
        $"{API_BASE_URL}{relativeUrl}")
        ' A missing key is only traced, and the request is still built and sent with that header
        ' value.
        If MouseEyesManager.Instance.MouseEyesApiKey.Length = 0 Then
            Trace.WriteLine("ProfileLibraryService.CreateModeratorRequest: The API K is """"")
        End If

        req.Headers.Add("X-Admin-Key", MouseEyesManager.Instance.MouseEyesApiKey)

        Return req
    End Function


    ''' <summary>
    ''' Returns False with no message for a blank or missing path. Any exception after those checks
    ''' shows an error box and also returns False.
    ''' </summary>
    Public Shared Function InstallProfileZip(zipFilePath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(zipFilePath) Then Return False
            If Not File.Exists(zipFilePath) Then Return False

            Dim userProfilesRoot As String = ProfileRegistry.GetUserProfilesRoot()
            If Not Directory.Exists(userProfilesRoot) Then
                Directory.CreateDirectory(userProfilesRoot)
            End If

            Using archive = ZipFile.OpenRead(zipFilePath)
                For Each entry In archive.Entries
                    ' Entry paths are joined to the profiles root as stored. For example, the
                    ' entry "two_eyes/eye.png" extracts to <root>\two_eyes/eye.png, which matches
                    ' the layout ProfilePackageBuilder writes.
                    Dim target = Path.Combine(userProfilesRoot, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    ' Directory entries such as "two_eyes/" have an empty Name, so only their
                    ' folder is created. Existing files with the same path are overwritten.
                    If entry.Name <> "" Then entry.ExtractToFile(target, True)
                Next
            End Using
            ' The refresh runs only after every entry has been extracted; if extraction throws, it
            ' is skipped.
            MouseEyesManager.Instance.RefreshInstalledProfiles()

            Return True

        Catch ex As Exception
            MessageBox.Show(
            $"Failed to install profile.{vbCrLf}{vbCrLf}{ex.Message}",
            "Profile Installation Error",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends the zip and preview image plus four text fields as one multipart form, with no admin
    ''' key. The opened file streams belong to the form and are closed when it is disposed.
    ''' </summary>
    Public Shared Async Function UploadProfileAsync(
    zipFilePath As String,
    previewImagePath As String,
    profileName As String,
    description As String,
    author As String,
    emailAddress As String) As Task

        Using form As New MultipartFormDataContent()
            form.Add(New StreamContent(File.OpenRead(zipFilePath)), "file", Path.GetFileName(zipFilePath))
            form.Add(New StreamContent(File.OpenRead(previewImagePath)), "preview", Path.GetFileName(previewImagePath))
            form.Add(New StringContent(profileName), "name")
            form.Add(New StringContent(description), "description")
            form.Add(New StringContent(author), "author")
            form.Add(New StringContent(emailAddress), "emailAddress")

            Dim response As HttpResponseMessage = Await _client.PostAsync($"{API_BASE_URL}/api/profiles/upload", form)
            Dim body As String = Await response.Content.ReadAsStringAsync()

            If Not response.IsSuccessStatusCode Then
                ' For example, a 413 reply throws "HTTP 413", a blank line, and then the server's
                ' body text.
                Throw New Exception($"HTTP {CInt(response.StatusCode)}" & $"{vbCrLf}{vbCrLf}" & body)
            End If
        End Using
    End Function

    ''' <summary>
    ''' EnsureSuccessStatusCode throws HttpRequestException on any non-2xx reply. Otherwise the JSON
    ''' body is read as a list.
    ''' </summary>
    Public Shared Async Function GetPendingProfilesAsync() As Task(Of List(Of PendingProfileLibraryItem))

        Using req = ProfileLibraryService.CreateModeratorRequest(
        HttpMethod.Get,
        "/api/profiles/pending")

            Dim res = Await _client.SendAsync(req)
            res.EnsureSuccessStatusCode()

            Return Await res.Content.ReadFromJsonAsync(Of List(Of PendingProfileLibraryItem))()
        End Using
    End Function

    ''' <summary>
    ''' Returns the pending package as raw bytes. profileId is placed into the path without
    ''' escaping.
    ''' </summary>
    Public Shared Async Function DownloadPendingProfileAsync(profileId As String) As Task(Of Byte())

        Using req = ProfileLibraryService.CreateModeratorRequest(
        HttpMethod.Get,
        $"/api/profiles/pending/{profileId}")

            Dim res = Await _client.SendAsync(req)
            res.EnsureSuccessStatusCode()

            Return Await res.Content.ReadAsByteArrayAsync()
        End Using
    End Function

    ''' <summary>
    ''' Approve and reject differ only in the last path segment. Both send a POST with no body and
    ''' report nothing beyond success or an exception.
    ''' </summary>
    Public Shared Async Function ApprovePendingProfileAsync(profileId As String) As Task

        Using req = ProfileLibraryService.CreateModeratorRequest(
        HttpMethod.Post,
        $"/api/profiles/pending/{profileId}/approve")

            Dim res = Await _client.SendAsync(req)
            res.EnsureSuccessStatusCode()
        End Using
    End Function
    Public Shared Async Function RejectPendingProfileAsync(profileId As String) As Task

        Using req = ProfileLibraryService.CreateModeratorRequest(
        HttpMethod.Post,
        $"/api/profiles/pending/{profileId}/reject")

            Dim res = Await _client.SendAsync(req)
            res.EnsureSuccessStatusCode()
        End Using
    End Function
    ''' <summary>
    ''' Uses a plain GET with no key. GetFromJsonAsync throws on a non-success status.
    ''' </summary>
    Public Shared Async Function GetProfilesAsync() As Task(Of List(Of ProfileLibraryItem))
        Return Await _client.GetFromJsonAsync(Of List(Of ProfileLibraryItem))($"{API_BASE_URL}/api/profiles")
    End Function

End Class
