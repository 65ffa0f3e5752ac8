''' <summary>
''' Control kinds with explicit numeric values from zero through seven.
''' </summary>
Public Enum ControlType
    Eye = 0
    Pointer = 1
    StaticGraphic = 2
    DesktopMap = 3
    StaticMonitorImage = 4
    StaticMonitorOtherImage = 5
    CpuNetworkGauge = 6
    SmartGraphic = 7
End Enum
