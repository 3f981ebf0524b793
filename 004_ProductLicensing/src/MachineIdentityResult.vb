' Holds the identity scheme tag and hex fingerprint, both defaulting to empty.
Option Strict On
Option Explicit On


Public Class MachineIdentityResult

    Public Property Version As String = ""

    Public Property Fingerprint As String = ""

End Class
