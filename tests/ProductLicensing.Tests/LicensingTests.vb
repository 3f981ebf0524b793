Imports System.Globalization
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Xunit

' Keys are made in memory; no key, licence or vendor-public-key.json is written anywhere.
Public Class LicensingTests

    ''' <summary>
    ''' Product code shared by every test. Its mixed case matters: the fingerprint input upper-cases
    ''' it, while the product comparison during validation is case-sensitive.
    ''' </summary>
    Private Const Product As String = "RequestManager"
    Private Const Uuid As String = "4C4C4544-0042-3510-8052-B4C04F4E3232"
    ''' <summary>
    ''' One key pair for the whole class, made once in memory. Item1 is the private material that
    ''' signs, and Item2 is the public material that Validate checks against.
    ''' </summary>
    Private Shared ReadOnly Keys As Tuple(Of PrivateKeyMaterial, PublicKeyMaterial) = LicenseCrypto.CreateKeyPair()
    ''' <summary>
    ''' A second, unrelated pair whose signatures must be refused and whose key id must differ.
    ''' </summary>
    Private Shared ReadOnly OtherKeys As Tuple(Of PrivateKeyMaterial, PublicKeyMaterial) = LicenseCrypto.CreateKeyPair()
    ''' <summary>
    ''' Expected identity of the test machine. The UUID is usable, so L3 expects the SMBIOS-UUID
    ''' version, and host and serial play no part in it.
    ''' </summary>
    Private Shared ReadOnly Machine As MachineIdentityResult = MachineIdentityCalculator.Calculate(Product, "HOST", Uuid, "SN1")

    ''' <summary>
    ''' Returns the lower-case hex SHA-256 of the UTF-8 text, 64 characters long, computed apart
    ''' from the library so digests and fingerprints are checked from outside.
    ''' </summary>
    Private Shared Function Hex(text As String) As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Returns a fresh payload per call, so a case can edit it freely. It is valid from 10 to 20
    ''' January 2024, which contains Validate's default now of 15 January.
    ''' </summary>
    Private Shared Function NewPayload() As LicensePayload
        Return New LicensePayload() With {
            .ProductCode = Product, .LicenseId = "L-1", .CompanyName = "Test", .Features = New List(Of String) From {"Export"},
            .MachineIdentityVersion = Machine.Version, .MachineFingerprint = Machine.Fingerprint,
            .ValidFromUtc = "2024-01-10", .ValidUntilUtc = "2024-01-20"}
    End Function

    ''' <summary>
    ''' The digest is taken over the same canonical text that is signed, and the signing key
    ''' defaults to Keys.Item1.
    ''' </summary>
    Private Shared Function SignLicense(payload As LicensePayload, Optional key As PrivateKeyMaterial = Nothing) As SignedLicense
        Return New SignedLicense() With {
            .Payload = payload,
            .PayloadSha256 = Hex(LicenseCrypto.Canonical(payload)),
            .Signature = LicenseCrypto.Sign(payload, If(key, Keys.Item1))}
    End Function

    ''' <summary>
    ''' AssumeUniversal reads a string without an offset as UTC, and AdjustToUniversal converts one
    ''' that has an offset. So "2024-01-15" gives midnight UTC, and "2024-01-09T12:00:00Z" stays as
    ''' written.
    ''' </summary>
    Private Shared Function Utc(text As String) As Date
        Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
    End Function

    ''' <summary>
    ''' The "=" default stands for the test machine's own version or fingerprint, so a case can pass
    ''' any other value in its place.
    ''' </summary>
    Private Shared Function Validate(license As SignedLicense, Optional product As String = Product,
                                     Optional version As String = "=", Optional fingerprint As String = "=",
                                     Optional now As String = "2024-01-15") As LicenseValidationResult
        Return LicenseValidator.ValidateForProduct(license, Keys.Item2, product, If(version = "=", Machine.Version, version),
                                                   If(fingerprint = "=", Machine.Fingerprint, fingerprint), Utc(now))
    End Function

    ' L1: the vendor makes a 2048-bit key pair and signs the canonical payload; the signature checks out with plain RSA.
    <Fact>
    Public Sub L1_KeyPairSignsCanonicalPayload()
        Dim payload = NewPayload()
        Dim signature = LicenseCrypto.Sign(payload, Keys.Item1)
        Using rsaAlgorithm = RSA.Create()
            rsaAlgorithm.ImportParameters(LicenseCrypto.ToParameters(Keys.Item2, True))
            ' Checks with the platform RSA directly, over the UTF-8 canonical text with SHA-256
            ' and PKCS#1 v1.5 padding, so the signature format is proven apart from the library's
            ' validator.
            Assert.True(rsaAlgorithm.VerifyData(Encoding.UTF8.GetBytes(LicenseCrypto.Canonical(payload)),
                                                Convert.FromBase64String(signature), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
        End Using
        ' A 256-byte modulus means a 2048-bit key.
        Assert.Equal(256, Convert.FromBase64String(Keys.Item1.Modulus).Length)
        ' The canonical text is compact JSON whose first keys are SchemaVersion "3", ProductCode
        ' and LicenseId, in that order.
        Assert.StartsWith("{""SchemaVersion"":""3"",""ProductCode"":""RequestManager"",""LicenseId"":""L-1"",", LicenseCrypto.Canonical(payload))
        ' Signing refuses a payload of another schema version, and on the next line a product code
        ' that starts with '-'.
        Assert.Throws(Of InvalidDataException)(Function() LicenseCrypto.Sign(New LicensePayload() With {.ProductCode = Product, .SchemaVersion = "2"}, Keys.Item1))
        Assert.Throws(Of InvalidDataException)(Function() LicenseCrypto.Sign(New LicensePayload() With {.ProductCode = "-bad"}, Keys.Item1))
    End Sub

    ' L2: a signed licence, saved and read back as JSON, is valid for its product on its machine (digest in any case).
    <Fact>
    Public Sub L2_SignedLicenceIsValidForItsProduct()
        ' The signature and digest must survive a round trip through indented JSON, since they
        ' rest on the canonical text and not on the stored layout.
        Dim license = JsonConvert.DeserializeObject(Of SignedLicense)(JsonConvert.SerializeObject(SignLicense(NewPayload()), Formatting.Indented))
        ' The digest comparison ignores case, so an upper-case digest still validates.
        license.PayloadSha256 = license.PayloadSha256.ToUpperInvariant()
        Dim result = Validate(license)
        Assert.True(result.IsValid, result.Reason)
        Assert.False(result.IsExpired)
        ' The machine version and fingerprint supplied by the caller are also compared without
        ' regard to case.
        Assert.True(Validate(license, version:=Machine.Version.ToLowerInvariant(), fingerprint:=Machine.Fingerprint.ToUpperInvariant()).IsValid)
    End Sub

    ' L3: the fingerprint is the SHA-256 of "PRODUCT|version|machine value".
    <Fact>
    Public Sub L3_MachineFingerprint()
        Assert.Equal(MachineIdentityCalculator.SmbiosUuidVersion, Machine.Version)
        ' The fingerprint input is the upper-cased product code, the version tag and the UUID,
        ' joined by '|'.
        Assert.Equal(Hex("REQUESTMANAGER|SMBIOS-UUID-V1|" & Uuid), Machine.Fingerprint)
        ' With no UUID the identity falls back to host name and serial, which are upper-cased
        ' before hashing, as the expected "HOST|SN1" shows.
        Dim fallback = MachineIdentityCalculator.Calculate(Product, "host", Nothing, "sn1")
        Assert.Equal(MachineIdentityCalculator.BiosSerialHostVersion, fallback.Version)
        Assert.Equal(Hex("REQUESTMANAGER|BIOS-SERIAL-HOST-V1|HOST|SN1"), fallback.Fingerprint)
    End Sub

    ' Checks run in order; the first failure's reason wins, and only expiry sets IsExpired.
    <Theory>
    <InlineData("no licence", "contenu de la licence")>
    <InlineData("no payload", "contenu de la licence")>
    <InlineData("tampered", "Signature")>
    <InlineData("other key", "Signature")>
    <InlineData("signature not base64", "Signature")>
    <InlineData("invalid product code", "code produit")>
    <InlineData("other product", "code produit")>
    <InlineData("product case", "code produit")>
    <InlineData("other product and schema", "code produit")>
    <InlineData("licence schema", "version du format")>
    <InlineData("payload schema", "version du format")>
    <InlineData("no fingerprint", "empreinte du poste est absente")>
    <InlineData("unsupported version", "identification du poste")>
    <InlineData("other fingerprint", "identité matérielle")>
    <InlineData("bad start", "date de début")>
    <InlineData("bad end", "date d’expiration")>
    Public Sub ValidateForProduct_RejectsInOrder(caseName As String, reason As String)
        Dim payload = NewPayload()
        ' The licence keeps a reference to the same payload object. Edits to payload after this
        ' line therefore change what is validated, while the digest and signature stay those of
        ' the original; cases that need a consistent licence re-sign.
        Dim license = SignLicense(payload)
        Dim result As LicenseValidationResult = Nothing
        Select Case caseName
            Case "no licence" : result = Validate(Nothing)
            Case "no payload" : license.Payload = Nothing
            ' Extending the end date after signing must be caught as a signature failure before
            ' any date is read.
            Case "tampered" : payload.ValidUntilUtc = "2099-01-01"
            Case "other key" : license = SignLicense(payload, OtherKeys.Item1)
            ' A signature that isn't base64 is reported as a signature failure instead of being
            ' thrown.
            Case "signature not base64" : license.Signature = "not base64!"
            Case "invalid product code" : result = Validate(license, product:="bad code")
            Case "other product" : result = Validate(license, product:="OtherProduct")
            ' Product codes are compared with case, so "requestmanager" doesn't match
            ' "RequestManager".
            Case "product case" : result = Validate(license, product:="requestmanager")
            ' Both product and schema are wrong here, and the product reason wins.
            Case "other product and schema" : license.SchemaVersion = "2" : result = Validate(license, product:="OtherProduct")
            Case "licence schema" : license.SchemaVersion = "2"
            ' The payload changed after signing, yet the expected reason is the schema one, not
            ' Signature.
            Case "payload schema" : payload.SchemaVersion = "2"
            ' A blank fingerprint with an unknown version reports the missing fingerprint. The
            ' licence is re-signed so that the signature passes.
            Case "no fingerprint" : payload.MachineFingerprint = " " : payload.MachineIdentityVersion = "OTHER" : license = SignLicense(payload)
            ' The unsupported version is reported although the end date is also unreadable, so the
            ' version check precedes the dates.
            Case "unsupported version" : payload.MachineIdentityVersion = "OTHER" : payload.ValidUntilUtc = "x" : license = SignLicense(payload)
            Case "other fingerprint" : result = Validate(license, fingerprint:=Hex("other"))
            ' Both dates are bad here, and the start reason wins.
            Case "bad start" : payload.ValidFromUtc = "not a date" : payload.ValidUntilUtc = "" : license = SignLicense(payload)
            Case "bad end" : payload.ValidUntilUtc = "2024-13-45" : license = SignLicense(payload)
        End Select
        ' Cases that only edited the licence or the payload are validated here with the defaults.
        result = If(result, Validate(license))
        Assert.False(result.IsValid)
        Assert.False(result.IsExpired)
        Assert.Contains(reason, result.Reason)
    End Sub

    ' Calendar days in UTC, both ends inclusive; a blank start has no lower bound; offsets are converted.
    <Theory>
    <InlineData("2024-01-10", "2024-01-20", "2024-01-10T00:00:00Z", True, False)>
    <InlineData("2024-01-10", "2024-01-20", "2024-01-20T23:59:59Z", True, False)>
    <InlineData("2024-01-10", "2024-01-20", "2024-01-09T23:59:59Z", False, False)>
    <InlineData("2024-01-10", "2024-01-20", "2024-01-21T00:00:00Z", False, True)>
    <InlineData("", "2024-01-20", "2000-01-01T00:00:00Z", True, False)>
    <InlineData("2024-01-10T01:00:00+02:00", "2024-01-20T23:00:00-02:00", "2024-01-09T12:00:00Z", True, False)>
    <InlineData("2024-01-10T01:00:00+02:00", "2024-01-20T23:00:00-02:00", "2024-01-21T12:00:00Z", True, False)>
    Public Sub ValidateForProduct_ValidDays(validFrom As String, validUntil As String, now As String, valid As Boolean, expired As Boolean)
        Dim payload = NewPayload()
        payload.ValidFromUtc = validFrom
        payload.ValidUntilUtc = validUntil
        ' Days are compared in UTC. In the offset rows, the start 2024-01-10T01:00+02:00 is 9
        ' January 23:00 UTC, so 9 January at noon is inside the window. The end
        ' 2024-01-20T23:00-02:00 is 21 January 01:00 UTC, so 21 January at noon is still valid.
        ' Past the last day a licence is invalid and expired; before the first day it is only
        ' invalid.
        Dim result = Validate(SignLicense(payload), now:=now)
        Assert.Equal(valid, result.IsValid)
        Assert.Equal(expired, result.IsExpired)
    End Sub

    ' The UUID wins; the fallback needs both host name and serial; placeholders are refused.
    <Theory>
    <InlineData(Uuid, "HOST", "SN1", MachineIdentityCalculator.SmbiosUuidVersion)>
    <InlineData(Uuid, Nothing, Nothing, MachineIdentityCalculator.SmbiosUuidVersion)>
    <InlineData("not-a-uuid", "HOST", "SN1", MachineIdentityCalculator.BiosSerialHostVersion)>
    <InlineData("00000000-0000-0000-0000-000000000000", "HOST", "SN1", MachineIdentityCalculator.BiosSerialHostVersion)>
    <InlineData("ffffffff-ffff-ffff-ffff-ffffffffffff", "HOST", "SN1", MachineIdentityCalculator.BiosSerialHostVersion)>
    <InlineData(Nothing, "HOST", Nothing, Nothing)>
    <InlineData("", " ", "SN1", Nothing)>
    <InlineData("", "HOST", " To Be Filled By O.E.M. ", Nothing)>
    <InlineData("", "HOST", "System Serial Number", Nothing)>
    <InlineData("", "HOST", "Default string", Nothing)>
    <InlineData("", "HOST", "none", Nothing)>
    <InlineData("", "Unknown", "SN1", Nothing)>
    Public Sub Calculate_ChoosesIdentity(systemUuid As String, host As String, serial As String, version As String)
        ' A Nothing version in the data means no identity can be formed, so Calculate must throw.
        If version Is Nothing Then
            Assert.Throws(Of InvalidOperationException)(Function() MachineIdentityCalculator.Calculate(Product, host, systemUuid, serial))
        Else
            Assert.Equal(version, MachineIdentityCalculator.Calculate(Product, host, systemUuid, serial).Version)
        End If
    End Sub

    <Fact>
    Public Sub Calculate_NormalizesInputsAndNeedsValidProduct()
        ' The product is trimmed and upper-cased, and the UUID's braces, spaces and case are
        ' ignored. With a usable UUID, a different host and serial change nothing.
        Assert.Equal(Machine.Fingerprint, MachineIdentityCalculator.Calculate(" requestmanager ", "other", " {" & Uuid.ToLowerInvariant() & "} ", "x").Fingerprint)
        ' The fallback trims and upper-cases host and serial, and an empty UUID falls back just as
        ' Nothing does.
        Assert.Equal(MachineIdentityCalculator.Calculate(Product, "HOST", "", "SN1").Fingerprint,
                     MachineIdentityCalculator.Calculate(Product, " host ", Nothing, "sn1 ").Fingerprint)
        ' The product code is part of the hashed text, so the same machine gives another
        ' fingerprint for another product.
        Assert.NotEqual(Machine.Fingerprint, MachineIdentityCalculator.Calculate("OtherProduct", "HOST", Uuid, "SN1").Fingerprint)
        Assert.Throws(Of ArgumentException)(Function() MachineIdentityCalculator.Calculate("bad code", "HOST", Uuid, "SN1"))
        Assert.Throws(Of ArgumentException)(Function() MachineIdentityCalculator.Calculate(Nothing, "HOST", Uuid, "SN1"))
    End Sub

    ''' <summary>
    ''' Codes are trimmed and then must hold 1 to 64 characters: the 64-character row passes and the
    ''' 65-character row fails. A leading '.' or '-' is refused, as are a space inside the code, '/'
    ''' and non-ASCII letters.
    ''' </summary>
    <Theory>
    <InlineData("A", True)>
    <InlineData(" Request.Manager_2-x ", True)>
    <InlineData("A123456789012345678901234567890123456789012345678901234567890123", True)>
    <InlineData("A1234567890123456789012345678901234567890123456789012345678901234", False)>
    <InlineData(Nothing, False)>
    <InlineData("  ", False)>
    <InlineData("-abc", False)>
    <InlineData(".abc", False)>
    <InlineData("a b", False)>
    <InlineData("a/b", False)>
    <InlineData("Produit-é", False)>
    Public Sub IsValidProductCode(code As String, expected As Boolean)
        Assert.Equal(expected, LicenseProductRules.IsValidProductCode(code))
    End Sub

    <Fact>
    Public Sub Crypto_KeyIdAndCanonicalAreStable()
        Dim id = LicenseCrypto.KeyId(Keys.Item2)
        Assert.Matches("^[0-9a-f]{64}$", id)
        ' The id depends only on the public part. The public key, the public part derived from the
        ' private material, and a JSON round trip all give the same id.
        Assert.Equal(id, LicenseCrypto.KeyId(LicenseCrypto.ToPublic(Keys.Item1)))
        Assert.Equal(id, LicenseCrypto.KeyId(JsonConvert.DeserializeObject(Of PublicKeyMaterial)(JsonConvert.SerializeObject(Keys.Item2, Formatting.Indented))))
        Assert.NotEqual(id, LicenseCrypto.KeyId(OtherKeys.Item2))
        ' Passing the private material yields a different id.
        Assert.NotEqual(id, LicenseCrypto.KeyId(Keys.Item1))
        Dim canonical = LicenseCrypto.Canonical(NewPayload())
        ' The canonical text is the same before and after an indented JSON round trip of the
        ' payload.
        Assert.Equal(canonical, LicenseCrypto.Canonical(JsonConvert.DeserializeObject(Of LicensePayload)(JsonConvert.SerializeObject(NewPayload(), Formatting.Indented))))
    End Sub

End Class
