''' <summary>
''' Finds other programs' top-level windows that lie off every screen (MouseMap's red edge bars).
''' </summary>
Public NotInheritable Class ExternalWindowScanner

    Public Enum EdgeSide
        Left
        Right
        Top
        Bottom
    End Enum

    Public Class ExternalHint
        Public Property Bounds As Rectangle
        Public Property Edge As EdgeSide
        Public Property Title As String
    End Class

    Public Shared Function ScanIfNeeded() As IReadOnlyList(Of ExternalHint)
        Return Array.Empty(Of ExternalHint)()
    End Function

    Public Shared Sub Invalidate()
    End Sub

    Public Shared Function GetPhysicalMonitorForPoint(pt As Point) As Rectangle
        Return Screen.FromPoint(pt).Bounds
    End Function

    Public Shared Sub RelocateAll(hints As IEnumerable(Of ExternalHint))
    End Sub
End Class
