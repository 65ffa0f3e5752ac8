Option Strict On
''' <summary>
''' Signed license payload.
''' </summary>
Public Class LicensePayload
    ''' <summary> Fixed product identifier; must equal "MouseEyes". </summary>
    Public Property Product As String = "MouseEyes"

    ''' <summary> Opaque unique identifier for this license. </summary>
    Public Property LicenseId As Guid

    ''' <summary> License kind (Yearly or Lifetime). Immutable for a given license. </summary>
    Public Property LicenseKind As LicenseKind

    ''' <summary> Customer name (for display only). </summary>
    Public Property CustomerName As String

    ''' <summary> Customer email (for display only). </summary>
    Public Property CustomerEmail As String

    ''' <summary> UTC timestamp when this license was issued. </summary>
    Public Property IssuedUtc As Date

    ''' <summary> UTC encoded start date of validity. </summary>
    Public Property EffectiveStartUtc As Date

    ''' <summary> UTC encoded end date of validity. Nullable for Lifetime. </summary>
    Public Property ExpiresUtc As Date?

    ''' <summary>
    ''' Bitmask of features enabled by this license.
    ''' </summary>
    Public Property Features As LicensedFeatures = LicensedFeatures.None

    ''' <summary> Maximum allowed major version; 0 = no constraint. Immutable signed. </summary>
    Public Property MaxMajorVersion As Integer = 0
End Class
