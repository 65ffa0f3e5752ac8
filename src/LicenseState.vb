Option Strict On
Imports System.IO
''' <summary>
''' Runtime snapshot class returned by a check.
''' </summary>
Public Class LicenseState
    Public Property Status As LicenseValidationStatus = LicenseValidationStatus.Unlicensed
    Public Property Payload As LicensePayload = Nothing     ' nothing unless sig valid
    Public Property InstalledLicensePath As String = Nothing ' last path we touched (if any)
    Public Property LicenseFilePresent As Boolean = False     ' unambiguous presence/absence
    Public Property NotYetEffective As Boolean = False ' license exists but not yet effective (EffectiveStartUtc > now)

    ' -------- Convenience Flags --------

    ' True only when a license is present and fully valid (Valid).
    Public ReadOnly Property IsLicensed As Boolean
        Get
            ' Expired and not-yet-effective licenses keep their payload but still return False
            ' here.
            Return Status = LicenseValidationStatus.Valid
        End Get
    End Property

    ' “Paid” means a yearly or lifetime license payload is present.
    Public ReadOnly Property IsPaid As Boolean
        Get
            ' Can be True for Expired or not-yet-effective licenses, since their Payload is
            ' kept.
            If Payload Is Nothing Then Return False
            Return Payload.LicenseKind = LicenseKind.Yearly OrElse
           Payload.LicenseKind = LicenseKind.Lifetime
        End Get
    End Property

    Public ReadOnly Property ExpiresUtcSafe As DateTime?
        Get
            ' Returns Nothing both without a payload and for a payload with no expiry.
            If Payload Is Nothing Then
                Return Nothing
            Else
                Return Payload.ExpiresUtc
            End If
        End Get
    End Property
End Class
