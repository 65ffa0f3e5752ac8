''' <summary>
''' Three license kinds: free, yearly or lifetime, numbered from zero.
''' </summary>
Public Enum LicenseKind
    Free
    Yearly
    Lifetime
End Enum
