' A stand-in for the online profile library server, so that the Profile Library can be tried and
' tested on this machine. It answers the calls of ProfileLibraryService and ProfileInstaller from
' its data folder: approved/<id>/ and pending/<id>/, each with meta.json, profile.zip and preview.
' A new data folder starts with the profiles in seed/.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json

Public Module ProfileServer

    ''' <summary>Arguments: [port] [admin key] [data folder].</summary>
    Sub Main(args As String())
        Dim port = If(args.Length > 0, args(0), "5080")
        Dim adminKey = If(args.Length > 1, args(1), "moderator-key")
        Dim dataFolder = If(args.Length > 2, args(2), Path.Combine(Path.GetTempPath(), "ProfileServer"))
        Start($"http://127.0.0.1:{port}/", adminKey, dataFolder)
        Console.WriteLine($"Profile server on http://127.0.0.1:{port}/, admin key ""{adminKey}"", data in {dataFolder}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Listens on prefix until the returned listener is closed.</summary>
    Public Function Start(prefix As String, adminKey As String, dataFolder As String) As HttpListener
        Dim seed = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed")
        If Not Directory.Exists(dataFolder) Then
            For Each seedFile In Directory.GetFiles(seed, "*", SearchOption.AllDirectories)
                Dim target = Path.Combine(dataFolder, seedFile.Substring(seed.Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(seedFile, target)
            Next
        End If
        Directory.CreateDirectory(Path.Combine(dataFolder, "pending"))

        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Task.Run(Async Function()
                     While listener.IsListening
                         Dim context = Await listener.GetContextAsync()
                         Try
                             Await Answer(context, adminKey, dataFolder)
                         Catch ex As IOException
                             Send(context, 404, ex.Message)
                         Catch ex As Exception
                             Send(context, 500, ex.ToString())
                         End Try
                     End While
                 End Function)
        Return listener
    End Function

    Private Async Function Answer(context As HttpListenerContext, adminKey As String, dataFolder As String) As Task
        Dim request = context.Request
        Dim segments = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim id = segments.FirstOrDefault(Function(s) Guid.TryParseExact(s, "N", Nothing))
        Dim route = request.HttpMethod & " " & String.Join("/", segments.Select(Function(s) If(s = id, "{id}", s)))
        Dim approved = Path.Combine(dataFolder, "approved")
        Dim pending = Path.Combine(dataFolder, "pending")
        Console.WriteLine(route)

        If segments.Contains("pending") AndAlso request.Headers("X-Admin-Key") <> adminKey Then
            Send(context, 401, "A moderator call needs the X-Admin-Key the server was started with.")
            Return
        End If

        Select Case route
            Case "GET api/profiles"
                SendJson(context, Listing(approved, $"{request.Url.GetLeftPart(UriPartial.Authority)}/api/profiles/", False))
            Case "GET api/profiles/{id}/package"
                Send(context, 200, File.ReadAllBytes(Path.Combine(approved, id, "profile.zip")))
            Case "GET api/profiles/{id}/preview"
                Send(context, 200, File.ReadAllBytes(Path.Combine(approved, id, "preview")))
            Case "POST api/profiles/upload"
                SendJson(context, New Dictionary(Of String, String) From {{"id", Await StoreUpload(request, pending)}})
            Case "GET api/profiles/pending"
                SendJson(context, Listing(pending, $"{request.Url.GetLeftPart(UriPartial.Authority)}/api/profiles/pending/", True))
            Case "GET api/profiles/pending/{id}"
                Send(context, 200, File.ReadAllBytes(Path.Combine(pending, id, "profile.zip")))
            Case "POST api/profiles/pending/{id}/approve"
                Directory.Move(Path.Combine(pending, id), Path.Combine(approved, id))
                Send(context, 200, "Approved.")
            Case "POST api/profiles/pending/{id}/reject"
                Directory.Delete(Path.Combine(pending, id), True)
                Send(context, 200, "Rejected.")
            Case Else
                Send(context, 404, $"No such call: {route}")
        End Select
    End Function

    ''' <summary>The profiles in folder as the API lists them; only pending ones show the e-mail.</summary>
    Private Function Listing(folder As String, baseUrl As String, isPending As Boolean) As List(Of Dictionary(Of String, Object))
        Dim items As New List(Of Dictionary(Of String, Object))
        For Each profileFolder In Directory.GetDirectories(folder)
            Dim item = JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(Path.Combine(profileFolder, "meta.json")))
            Dim id = Path.GetFileName(profileFolder)
            item("id") = id
            If isPending Then
                item("downloadUrl") = baseUrl & id
            Else
                item.Remove("emailAddress")
                item("downloadUrl") = $"{baseUrl}{id}/package"
                item("previewImages") = {$"{baseUrl}{id}/preview"}
            End If
            items.Add(item)
        Next
        Return items
    End Function

    ''' <summary>Stores a multipart upload (file, preview and the text fields) as a pending profile.</summary>
    Private Async Function StoreUpload(request As HttpListenerRequest, pending As String) As Task(Of String)
        Dim content As New StreamContent(request.InputStream)
        content.Headers.ContentType = MediaTypeHeaderValue.Parse(request.ContentType)
        Dim form = Await content.ReadAsMultipartAsync()
        Dim id = Guid.NewGuid().ToString("N")
        Dim folder = Directory.CreateDirectory(Path.Combine(pending, id)).FullName
        Dim meta As New Dictionary(Of String, String) From {{"created", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm")}}
        For Each part In form.Contents
            Dim name = part.Headers.ContentDisposition.Name.Trim(""""c)
            If name = "file" OrElse name = "preview" Then
                File.WriteAllBytes(Path.Combine(folder, If(name = "file", "profile.zip", name)), Await part.ReadAsByteArrayAsync())
            Else
                meta(name) = Await part.ReadAsStringAsync()
            End If
        Next
        File.WriteAllText(Path.Combine(folder, "meta.json"), JsonSerializer.Serialize(meta))
        Return id
    End Function

    Private Sub SendJson(context As HttpListenerContext, value As Object)
        context.Response.ContentType = "application/json"
        Send(context, 200, JsonSerializer.Serialize(value))
    End Sub

    Private Sub Send(context As HttpListenerContext, status As Integer, body As String)
        Send(context, status, Encoding.UTF8.GetBytes(body))
    End Sub

    Private Sub Send(context As HttpListenerContext, status As Integer, body As Byte())
        context.Response.StatusCode = status
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

End Module
