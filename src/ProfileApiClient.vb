' Fetches a JSON array from the given URL with one HttpClient kept for the life of the client
' object, throws on any non-success HTTP status before the body is read, and maps the body to
' ApiProfile objects, matching property names regardless of case.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading.Tasks

Public Class ProfileApiClient
    Private ReadOnly _httpClient As New HttpClient()
    
    Public Async Function GetProfilesAsync(apiUrl As String) As Task(Of List(Of ApiProfile))
        Dim response = Await _httpClient.GetAsync(apiUrl)
        response.EnsureSuccessStatusCode()
        
        Dim json = Await response.Content.ReadAsStringAsync()
        Dim options = New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }
        
        Return JsonSerializer.Deserialize(Of List(Of ApiProfile))(json, options)
    End Function
End Class
