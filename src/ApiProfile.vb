''' <summary>
''' Plain data holder for one profile entry: its identity, authorship, preview image list, download
''' address and version.
''' </summary>
Public Class ApiProfile
    Public Property Id As String
    Public Property Name As String
    Public Property Description As String
    Public Property Author As String
    Public Property PreviewImages As List(Of String)
    Public Property DownloadUrl As String
    Public Property Version As String
    Public Property Created As String
End Class
