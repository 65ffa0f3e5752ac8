''' <summary>
''' Plain data holder with one Boolean flag and two strings, no logic.
''' </summary>
Public Class ModeratorConfig
    Public Property ModeratorEnabled As Boolean
    Public Property ModeratorKey As String

    Public Property MouseEyesApiKey As String

End Class
