Option Strict On
Option Explicit On

Imports System.Text.Json.Serialization

' Holds metadata for a profile; kept for compatibility with the older profile structure.
Public Class EyeProfileStructure

    ''' <summary>
    ''' Id and Name are excluded from JSON, so after deserializing they stay Nothing until set in
    ''' code, and ToString returns Nothing.
    ''' </summary>
    <JsonIgnore>
    Public Property Id As String
    <JsonIgnore>
    Public Property Name As String
    Public Property Description As String
    Public Property Type As ProfileType
    Public Property IsCustom As Boolean
    Public Property IconPath As String
    Public Property ProfileWidthPercentage As Double
    Public Property ScaleWithForm As Boolean = True  ' Default to scaling with form
    Public Property DesignHeight As Integer = 150    ' Default design height for profile scaling calculations
    Public Property Controls As List(Of ControlDefinition)

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class
