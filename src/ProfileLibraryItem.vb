''' <summary>A profile in the online library, as the profile server lists it.</summary>
Public Class ProfileLibraryItem
    Inherits ApiProfile
End Class

''' <summary>An uploaded profile waiting for a moderator; it also carries the uploader's e-mail.</summary>
Public Class PendingProfileLibraryItem
    Inherits ProfileLibraryItem
    Public Property EmailAddress As String
End Class
