''' <summary>
''' Possible signing sources: Unknown, AdminUI or Azure, numbered from zero.
''' </summary>
Public Enum SigningOrigin
    Unknown
    AdminUI
    Azure
End Enum
