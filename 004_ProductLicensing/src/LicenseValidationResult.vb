' Carries a validation outcome: validity, expiry flag and a reason text defaulting to empty.
Option Strict On
Option Explicit On


Public Class LicenseValidationResult

    Public Property IsValid As Boolean

    Public Property IsExpired As Boolean

    Public Property Reason As String = String.Empty

End Class
