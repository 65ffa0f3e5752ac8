''' <summary>
''' Three display conditions keyed to which monitor currently holds the mouse.
''' </summary>
Public Enum SmartGraphicDisplayMode
    Always
    OnlyWhenMouseOnThisMonitor
    OnlyWhenMouseOnOtherMonitor
End Enum
