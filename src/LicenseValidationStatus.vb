''' <summary>
''' Results of validating a license, including signature and product mismatches.
''' </summary>
Public Enum LicenseValidationStatus
    Unlicensed
    Valid
    Expired
    InvalidSignature
    WrongProduct
    Malformed
    TrialFull  
End Enum
