' Describes one placed control in a profile as a JSON-serialisable record: identity, type,
' geometry, stacking order, image paths and scaling flags, plus settings used by smart sources and
' pointer controls. Image paths are stored relative to the profile folder, and
' GetResolvedGraphicPath joins them to a given folder to get a usable path.
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Text.Json.Serialization

Public Class ControlDefinition
    ' Must be shared and unique
    Public Property ID As String

    ''' <summary>
    ''' Serialises Type as its enum member name rather than its number.
    ''' </summary>
    <JsonConverter(GetType(JsonStringEnumConverter))>
    Public Property Type As ControlType

    Public Property Position As Point
    Public Property Size As Size
    Public Property ZOrder As Integer

    ' The graphic displayed in runtime
    ' Path relative to profile folder
    Public Property ImagePath As String

    ' The last source graphic for replacement comparison
    Public Property SourceImagePath As String

    Public Property Anchor As Point
    ''' <summary>
    ''' With System.Text.Json, these initial values stay in place when the JSON omits the property.
    ''' </summary>
    Public Property ScaleWithForm As Boolean = True
    Public Property MaintainAspectRatio As Boolean = True

    ' ── Smart Sources specific settings ───────────────
    Public Property RefreshMs As Integer = 1000
    Public Property PupilSize As Double?
    Public Property EyeImageScale As Double?
    Public Property DrawBorder As Boolean = True
    Public Property SmartDisplayMode As SmartGraphicDisplayMode = SmartGraphicDisplayMode.Always


#Region "Pointer"

    Public Property IsPointer As Boolean = False
    Public Property MonitorIndex As Integer
    Public Property ShowMouseDot As Boolean = True

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns an empty string when ImagePath is null or empty; a folder "C:\p" and ImagePath
    ''' "img\a.png" give "C:\p\img\a.png", and a rooted ImagePath is returned unchanged by
    ''' Path.Combine.
    ''' </summary>
    Public Function GetResolvedGraphicPath(profileFolder As String) As String
        If Not String.IsNullOrEmpty(Me.ImagePath) Then
            Return Path.Combine(profileFolder, Me.ImagePath)
        End If
        Return String.Empty
    End Function

#End Region

End Class
