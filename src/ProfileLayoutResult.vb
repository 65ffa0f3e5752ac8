' Carries BuildLayout's output: the profile used, built drawables, final form size and controls
' with missing images.
Imports System.Drawing

Public Class ProfileLayoutResult
    Public Property UsedProfile As EyeProfileStructure
    Public Property Drawables As List(Of DrawableControlAbstract)
    Public Property FinalFormSize As Size
    Public Property RejectedControls As List(Of (Control As ControlDefinition, Reason As String))
End Class
