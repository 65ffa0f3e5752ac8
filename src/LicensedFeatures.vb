''' <summary>
''' Represents the set of premium features unlocked by a valid MouseEyes license.
''' </summary>
''' <remarks>
''' Each value represents a distinct premium capability and occupies its own bit
''' (powers of two: 1, 2, 4, 8, ...).
'''
''' Do NOT renumber, reorder or repurpose existing values. When adding a new
''' capability, assign the next unused power of two.
''' </remarks>
<Flags()>
Public Enum LicensedFeatures
    ''' <summary>
    ''' None has no bits, so HasFlag(None) is always True; test features with And instead.
    ''' </summary>
    None = 0
    SuppressSplash = 1
    ReducedSplashDelay = 2
    FutureFeature1 = 4
End Enum
