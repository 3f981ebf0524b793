' Exposes the current license schema version as a shared string constant.
Option Strict On
Option Explicit On

Public Module LicenseContract
    Public Const CurrentSchemaVersion As String = "3"
End Module
