Public NotInheritable Class ProfileIds
    Public Const TwoEyes As String = "two_eyes"
    Public Const SingleEye As String = "single_eye"
    Public Const DesktopMap As String = "desktop_map"
    Public Const Pointer As String = "pointer"
    Public Const CpuNetwork As String = "cpu_network"
    ''' <summary>
    ''' Same string as TwoEyes, so the default matches that id in any comparison.
    ''' </summary>
    Public Const DefaultProfile As String = TwoEyes

    Private Sub New()

    End Sub

End Class
