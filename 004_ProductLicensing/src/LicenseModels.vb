''' <summary>
''' Defines the data shapes exchanged by the licensing code. These are the key material, the payload
''' that gets signed, the signed envelope around it, and the request and registration records.
''' LicenseCrypto serializes LicensePayload and the key classes to JSON for hashing and signing, so
''' their properties form part of the signed format. Defaults set SchemaVersion to "3", the only
''' value the signing and checking code accepts.
''' </summary>
Public Class PublicKeyMaterial
    Public Property Algorithm As String = "RSA-2048-SHA256"

    ' Les clés sont encodées en Base64.
    Public Property Modulus As String = ""

    Public Property Exponent As String = ""
End Class

''' <summary>
''' Inheriting from PublicKeyMaterial lets ToParameters take either key type. Serializing an
''' instance also writes the private fields.
''' </summary>
Public Class PrivateKeyMaterial
    Inherits PublicKeyMaterial

    Public Property D As String = ""
    Public Property P As String = ""
    Public Property Q As String = ""
    Public Property DP As String = ""
    Public Property DQ As String = ""
    Public Property InverseQ As String = ""
End Class

''' <summary>
''' Every property, defaults included, goes into the canonical JSON that is signed. A change here
''' invalidates existing signatures.
''' </summary>
Public Class LicensePayload
    Public Property SchemaVersion As String = "3"
    Public Property ProductCode As String = ""
    Public Property LicenseId As String = ""
    Public Property CustomerId As String = ""
    Public Property CompanyName As String = ""
    Public Property OrderNumber As String = ""
    Public Property Edition As String = "Standard"
    Public Property Environment As String = "production"
    Public Property ComputerName As String = ""
    Public Property MachineIdentityVersion As String = ""
    ''' <summary>
    ''' This must be non-blank. It is compared case-insensitively with the fingerprint the caller
    ''' supplies.
    ''' </summary>
    Public Property MachineFingerprint As String = ""
    ''' <summary>
    ''' ValidFromUtc may be blank, meaning no start date. ValidUntilUtc must parse, and both are
    ''' read with the invariant culture as UTC.
    ''' </summary>
    Public Property ValidFromUtc As String = ""
    Public Property ValidUntilUtc As String = ""
    Public Property MaxProductVersion As String = ""
    ''' <summary>
    ''' List order is part of the serialized text, so the same features in another order give a
    ''' different signature.
    ''' </summary>
    Public Property Features As New List(Of String)()
    Public Property MaxInstallations As Integer = 1
End Class

Public Class SignedLicense
    Public Property SchemaVersion As String = "3"
    Public Property Payload As New LicensePayload()
    ''' <summary>
    ''' This holds the lowercase hex SHA-256 of the canonical payload. Verify recomputes it and
    ''' compares without regard to case.
    ''' </summary>
    Public Property PayloadSha256 As String = ""
    Public Property SignatureAlgorithm As String = "RSA-SHA256"
    Public Property Signature As String = ""
End Class

Public Class LicenseRequest
    Public Property SchemaVersion As String = "3"
    Public Property ProductCode As String = ""
    Public Property RequestId As String = ""
    Public Property CompanyName As String = ""
    Public Property CustomerId As String = ""
    Public Property ContactEmail As String = ""
    Public Property OrderNumber As String = ""
    Public Property Environment As String = "production"
    Public Property ComputerLabel As String = ""
    Public Property ComputerName As String = ""
    Public Property ComputerDomain As String = ""
    Public Property Manufacturer As String = ""
    Public Property Model As String = ""
    Public Property ProductVersion As String = ""
    Public Property MachineIdentityVersion As String = ""
    Public Property MachineFingerprint As String = ""
    Public Property CreatedUtc As DateTime
End Class

Public Class LicenseProductRegistration
    Public Property ProductCode As String = ""
    Public Property DisplayName As String = ""
End Class

Public Class StoredLicenseRequest
    Public Property Request As New LicenseRequest()
    Public Property Status As String = "Received"
    Public Property Notes As String
    Public Property ReceivedUtc As DateTime
    Public Property IssuedUtc As DateTime?
    Public Property LicenseId As String
    Public Property ValidUntilUtc As String
End Class
