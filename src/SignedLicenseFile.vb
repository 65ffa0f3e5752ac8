Option Strict On
''' <summary>
''' On-disk container. The signature is computed over PayloadJson.
''' </summary>
Public Class SignedLicenseFile
    ''' <summary>
    ''' Kept as a string so verification uses the exact signed text.
    ''' </summary>
    Public Property PayloadJson As String
    Public Property SignatureBase64 As String
    Public Property FormatVersion As Integer = 1
    Public Property SigningOrigin As SigningOrigin = SigningOrigin.Unknown
End Class
