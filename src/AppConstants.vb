Option Strict On

''' <summary>
''' Application-level constants used throughout MouseEyes.
'''
''' This module centralizes non-UI magic numbers so we can
''' avoid scattering hard-coded values across the codebase.
''' </summary>
Public Module AppConstants

    ''' <summary>
    ''' Custom Windows message used to ask the primary MouseEyes
    ''' instance to bring itself to the foreground.
    ''' </summary>
    Public Const WM_SHOWME As Integer = &H8001   ' 32769

End Module
