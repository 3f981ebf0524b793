' Decides whether a signed license may be used on this machine for a given product and returns a
' result with a French message. The checks run in order, and the first failure wins. First come
' the signature, schema and product code through LicenseCrypto.VerifyForProduct. Then the stored
' machine identity, its version and the caller's identity are checked, and last the date window.
' Only expiry sets IsExpired.
Imports System.Globalization

Public NotInheritable Class LicenseValidator

    Private Sub New()
    End Sub

    Public Shared Function ValidateForProduct(license As SignedLicense, vendorKey As PublicKeyMaterial,
                                              expectedProductCode As String,
                                              machineIdentityVersion As String,
                                              machineFingerprint As String,
                                              Optional utcNow? As Date = Nothing) As LicenseValidationResult
        If license Is Nothing OrElse license.Payload Is Nothing Then
            Return Invalid("Le contenu de la licence est invalide.")
        End If

        ' When verification fails, the fields are examined again only to choose a clearer message.
        ' A product mismatch is reported before a schema mismatch, and anything else is reported
        ' as a bad signature.
        If Not LicenseCrypto.VerifyForProduct(license, vendorKey, expectedProductCode) Then
            If Not String.Equals(license.Payload.ProductCode, expectedProductCode, StringComparison.Ordinal) Then
                Return Invalid("Le code produit de la licence ne correspond pas au produit attendu.")
            ElseIf Not String.Equals(license.SchemaVersion, "3", StringComparison.Ordinal) OrElse
                   Not String.Equals(license.Payload.SchemaVersion, "3", StringComparison.Ordinal) Then
                Return Invalid("La version du format de licence n’est pas prise en charge.")
            End If

            Return Invalid("Signature de licence invalide.")
        End If

        Dim payload = license.Payload

        If String.IsNullOrWhiteSpace(payload.MachineFingerprint) Then
            Return Invalid("L’empreinte du poste est absente de la licence.")
        End If

        If Not MachineIdentityCalculator.IsSupportedVersion(payload.MachineIdentityVersion) Then
            Return Invalid("La méthode d’identification du poste n’est pas prise en charge.")
        End If

        ' The comparison ignores case, so fingerprints that differ only in hex letter case still
        ' match.
        If Not String.Equals(machineIdentityVersion, payload.MachineIdentityVersion, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(machineFingerprint, payload.MachineFingerprint, StringComparison.OrdinalIgnoreCase) Then
            Return Invalid("La licence ne correspond pas à l’identité matérielle de ce poste.")
        End If

        Dim validFrom = ParseDate(payload.ValidFromUtc)
        Dim validUntil = ParseDate(payload.ValidUntilUtc)

        ' A blank start date means no lower bound, but a start date that is present and cannot be
        ' parsed rejects the license.
        If Not String.IsNullOrWhiteSpace(payload.ValidFromUtc) AndAlso Not validFrom.HasValue Then
            Return Invalid("La date de début de la licence est invalide.")
        End If

        If Not validUntil.HasValue Then
            Return Invalid("La date d’expiration de la licence est invalide.")
        End If

        ' Checks compare whole UTC calendar days. A supplied utcNow of Unspecified kind is treated
        ' as local time by ToUniversalTime.
        Dim today = If(utcNow.HasValue, utcNow.Value, Date.UtcNow).ToUniversalTime().Date

        If validFrom.HasValue AndAlso today < validFrom.Value.Date Then
            Return Invalid("La période de validité n’est pas encore commencée.")
        End If

        ' The end date is inclusive. A license ending on day D stays valid all of day D and is
        ' reported as expired from D+1.
        If today > validUntil.Value.Date Then
            Return New LicenseValidationResult() With {.IsValid = False, .IsExpired = True, .Reason = "La licence est expirée."}
        End If

        Return New LicenseValidationResult() With {.IsValid = True, .Reason = "Licence signée valide."}
    End Function

    Private Shared Function Invalid(reason As String) As LicenseValidationResult
        Return New LicenseValidationResult() With {.IsValid = False, .Reason = reason}
    End Function

    Private Shared Function ParseDate(value As String) As Date?
        Dim result As Date

        ' AssumeUniversal reads text without an offset as UTC. Text with an offset is converted,
        ' so 01:00+02:00 becomes 23:00 UTC of the previous day and shifts the date compared.
        If Date.TryParse(value, CultureInfo.InvariantCulture,
                         DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, result) Then
            Return result.ToUniversalTime()
        End If

        Return Nothing
    End Function

End Class
