' Creates RSA key pairs, signs license payloads and checks signed licenses against a vendor public
' key. Keys are held as Base64 strings and rebuilt into RSAParameters by ToParameters before each
' operation. Signing and checking both hash the UTF-8 bytes of Canonical, so they agree only while
' LicensePayload serializes to the same text. VerifyForProduct runs the cheap schema and product
' checks, then calls Verify for the digest and PKCS#1 signature.
Option Strict On

Imports Newtonsoft.Json
Imports System.IO
Imports System.Security.Cryptography

Public NotInheritable Class LicenseCrypto

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Exports every private parameter of a new 2048-bit key. The public half comes from ToPublic,
    ''' so both items share modulus and exponent.
    ''' </summary>
    Public Shared Function CreateKeyPair() As Tuple(Of PrivateKeyMaterial, PublicKeyMaterial)
        Using rsaAlgorithm As New RSACryptoServiceProvider(2048)
            Dim p = rsaAlgorithm.ExportParameters(True)

            Dim privateMaterial As New PrivateKeyMaterial() With {
                .Algorithm = "RSA-2048-SHA256",
                .Modulus = B64(p.Modulus),
                .Exponent = B64(p.Exponent),
                .D = B64(p.D),
                .P = B64(p.P),
                .Q = B64(p.Q),
                .DP = B64(p.DP),
                .DQ = B64(p.DQ),
                .InverseQ = B64(p.InverseQ)
            }

            Return Tuple.Create(privateMaterial, ToPublic(privateMaterial))
        End Using
    End Function

    ''' <summary>
    ''' Returns the 64-character lowercase hex SHA-256 of the key's compact JSON. The JSON follows
    ''' the runtime type, so a PrivateKeyMaterial gives a different id than its public half.
    ''' </summary>
    Public Shared Function KeyId(key As PublicKeyMaterial) As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Canonical(key)))) _
                .Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Shared Function Sign(payload As LicensePayload, key As PrivateKeyMaterial) As String
        If payload Is Nothing Then
            Throw New ArgumentNullException(NameOf(payload))
        End If

        ' Refuses payloads that VerifyForProduct would reject anyway. Only the Base64 signature is
        ' returned, and PayloadSha256 is not filled in here.
        If Not String.Equals(payload.SchemaVersion, "3", StringComparison.Ordinal) OrElse
           Not LicenseProductRules.IsValidProductCode(payload.ProductCode) Then
            Throw New InvalidDataException("Le payload doit utiliser le schéma courant et un code produit valide.")
        End If

        Using rsaAlgorithm = RSA.Create()
            ' The private key is passed as its base type, and ToParameters gets the private fields
            ' back through TryCast.
            rsaAlgorithm.ImportParameters(ToParameters(key, True))

            Return Convert.ToBase64String(
                rsaAlgorithm.SignData(
                    System.Text.Encoding.UTF8.GetBytes(Canonical(payload)),
                    HashAlgorithmName.SHA256,
                    RSASignaturePadding.Pkcs1))
        End Using
    End Function

    Private Shared Function Verify(license As SignedLicense, vendorKey As PublicKeyMaterial) As Boolean
        Try
            ' The digest and the signature cover the same bytes, so a payload edited after signing
            ' fails the first check.
            Dim canonicalPayload = System.Text.Encoding.UTF8.GetBytes(Canonical(license.Payload))

            Using sha = SHA256.Create()
                Dim digest = BitConverter.ToString(sha.ComputeHash(canonicalPayload)).Replace("-", "").ToLowerInvariant()
                If Not digest.Equals(license.PayloadSha256, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            End Using

            Using rsaAlgorithm = RSA.Create()
                rsaAlgorithm.ImportParameters(ToParameters(vendorKey, False))

                Return rsaAlgorithm.VerifyData(
                    canonicalPayload,
                    Convert.FromBase64String(license.Signature),
                    HashAlgorithmName.SHA256,
                    RSASignaturePadding.Pkcs1)
            End Using
        Catch
            ' Any exception, such as malformed Base64 in the signature or the key, becomes False
            ' instead of being thrown.
            Return False
        End Try
    End Function

    Public Shared Function VerifyForProduct(license As SignedLicense, vendorKey As PublicKeyMaterial,
                                            expectedProductCode As String) As Boolean
        If license?.Payload Is Nothing OrElse Not LicenseProductRules.IsValidProductCode(expectedProductCode) Then
            Return False
        End If

        ' The product code must match exactly. IsValidProductCode trims its input, but this
        ' comparison does not.
        If Not String.Equals(license.SchemaVersion, "3", StringComparison.Ordinal) OrElse
           Not String.Equals(license.Payload.SchemaVersion, "3", StringComparison.Ordinal) OrElse
           Not String.Equals(license.Payload.ProductCode, expectedProductCode, StringComparison.Ordinal) Then
            Return False
        End If

        Return Verify(license, vendorKey)
    End Function

    ''' <summary>
    ''' Renaming, adding or reordering LicensePayload properties changes this text and makes
    ''' licenses signed earlier fail verification.
    ''' </summary>
    Public Shared Function Canonical(value As Object) As String
        Return JsonConvert.SerializeObject(value, Formatting.None)
    End Function

    Public Shared Function ToPublic(key As PrivateKeyMaterial) As PublicKeyMaterial
        Return New PublicKeyMaterial() With {
            .Algorithm = key.Algorithm,
            .Modulus = key.Modulus,
            .Exponent = key.Exponent
        }
    End Function

    Public Shared Function ToParameters(key As PublicKeyMaterial, includePrivate As Boolean) As RSAParameters
        Dim parameters As New RSAParameters() With {
            .Modulus = UnB64(key.Modulus),
            .Exponent = UnB64(key.Exponent)
        }

        Dim privateKey = TryCast(key, PrivateKeyMaterial)
        ' Verify passes False, so it always gets a public-only key, even from private material.
        If includePrivate AndAlso privateKey IsNot Nothing Then
            parameters.D = UnB64(privateKey.D)
            parameters.P = UnB64(privateKey.P)
            parameters.Q = UnB64(privateKey.Q)
            parameters.DP = UnB64(privateKey.DP)
            parameters.DQ = UnB64(privateKey.DQ)
            parameters.InverseQ = UnB64(privateKey.InverseQ)
        End If

        Return parameters
    End Function

    Private Shared Function B64(value As Byte()) As String
        ' A null array is encoded as an empty string, and UnB64 turns a null string into an empty
        ' array.
        Return Convert.ToBase64String(If(value, Array.Empty(Of Byte)()))
    End Function

    Private Shared Function UnB64(value As String) As Byte()
        Return Convert.FromBase64String(If(value, ""))
    End Function

End Class
