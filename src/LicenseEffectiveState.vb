''' <summary>
''' Three effective license states: licensed, trial or expired, numbered from zero.
''' </summary>
Public Enum LicenseEffectiveState
    Licensed
    Trial
    Expired
End Enum
