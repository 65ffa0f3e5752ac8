' Holds the defaults and allowed ranges for pupil size and eye-image scale, plus two normalizers
' that return the value only when it is finite and within its range, and otherwise return the
' default.
Option Strict On
Option Explicit On

Public Module EyeConstants
    Public Const DEFAULT_PUPIL_SIZE_FACTOR As Double = 0.25
    Public Const MIN_PUPIL_SIZE_FACTOR As Double = 0.001
    Public Const MAX_PUPIL_SIZE_FACTOR As Double = 0.9
    Public Const DEFAULT_EYE_IMAGE_SCALE As Double = 1.0
    Public Const MIN_EYE_IMAGE_SCALE As Double = 0.001
    Public Const MAX_EYE_IMAGE_SCALE As Double = 5.0

    Public Function NormalizeEyeImageScale(value As Double?) As Double
        If Not value.HasValue Then
            Return DEFAULT_EYE_IMAGE_SCALE
        End If

        Dim v = value.Value
        ' Bounds are inclusive, so 5.0 passes. Values such as 5.01, NaN or infinity fall back to
        ' 1.0 rather than being clamped to the nearest bound.
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) OrElse v < MIN_EYE_IMAGE_SCALE OrElse v > MAX_EYE_IMAGE_SCALE Then
            Return DEFAULT_EYE_IMAGE_SCALE
        End If

        Return v
    End Function

    Public Function NormalizePupilSize(value As Double?) As Double
        If Not value.HasValue Then
            Return DEFAULT_PUPIL_SIZE_FACTOR
        End If

        Dim v = value.Value
        ' The same rule applies to pupil size, so 0.95 returns 0.25, not 0.9.
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) OrElse v < MIN_PUPIL_SIZE_FACTOR OrElse v > MAX_PUPIL_SIZE_FACTOR Then
            Return DEFAULT_PUPIL_SIZE_FACTOR
        End If

        Return v
    End Function
End Module
