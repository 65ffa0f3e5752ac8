''' <summary>
''' Profile kinds with explicit values from zero through four, including Custom.
''' </summary>
Public Enum ProfileType
    Eyes = 0
    Pointer = 1
    StaticGraphic = 2
    DesktopMap = 3
    Custom = 4
End Enum
