' Derives a product-specific machine fingerprint by SHA-256 hashing the product code together with
' one of two machine-identity schemes. Calculate normalizes its inputs, prefers a usable SMBIOS
' UUID and otherwise falls back to computer name plus BIOS serial, throwing if neither works. The
' chosen scheme tag is embedded in the hashed payload and returned alongside the lowercase hex
' digest, and IsSupportedVersion recognizes exactly those two tags.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class MachineIdentityCalculator

    Public Const SmbiosUuidVersion As String = "SMBIOS-UUID-V1"
    Public Const BiosSerialHostVersion As String = "BIOS-SERIAL-HOST-V1"
    ''' <summary>
    ''' Compared case-insensitively; a computer name or serial equal to any of these is treated as
    ''' unusable.
    ''' </summary>
    Private Shared ReadOnly RejectedValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "UNKNOWN",
        "NONE",
        "DEFAULT STRING",
        "TO BE FILLED BY O.E.M.",
        "SYSTEM SERIAL NUMBER"
    }

    Private Sub New()
    End Sub

    Public Shared Function Calculate(productCode As String, computerName As String, systemUuid As String, biosSerialNumber As String) As MachineIdentityResult
        If Not LicenseProductRules.IsValidProductCode(productCode) Then
            Throw New ArgumentException("Un code produit valide est obligatoire.", NameOf(productCode))
        End If

        Dim normalizedComputerName = Normalize(computerName)
        Dim normalizedUuid = NormalizeUuid(systemUuid)
        Dim normalizedSerial = Normalize(biosSerialNumber)

        Dim version As String
        Dim machineValue As String
        ' A usable UUID always wins, so name and serial are ignored whenever it passes.
        If IsUsableUuid(normalizedUuid) Then
            version = SmbiosUuidVersion
            machineValue = normalizedUuid
        ElseIf IsUsableValue(normalizedComputerName) AndAlso IsUsableValue(normalizedSerial) Then
            version = BiosSerialHostVersion
            machineValue = normalizedComputerName & "|" & normalizedSerial
        Else
            Throw New InvalidOperationException("Le poste ne fournit ni UUID SMBIOS valide ni numéro de série BIOS utilisable.")
        End If

        ' Example: product " abc " with a good UUID hashes "ABC|SMBIOS-UUID-V1|<uuid>"; the
        ' 32-byte digest becomes 64 lowercase hex characters.
        Dim payload = productCode.Trim().ToUpperInvariant() & "|" & version & "|" & machineValue
        Dim hash As Byte()
        Using hasher = SHA256.Create()
            hash = hasher.ComputeHash(Encoding.UTF8.GetBytes(payload))
        End Using

        Return New MachineIdentityResult() With {
            .Version = version,
            .Fingerprint = BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        }
    End Function

    Public Shared Function IsSupportedVersion(version As String) As Boolean
        Return String.Equals(version, SmbiosUuidVersion, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(version, BiosSerialHostVersion, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim().ToUpperInvariant()
    End Function

    Private Shared Function NormalizeUuid(value As String) As String
        ' Stripping braces lets "{guid}" and bare guid forms yield the same machine value.
        Return Normalize(value).Trim("{"c, "}"c)
    End Function

    Private Shared Function IsUsableUuid(value As String) As Boolean
        Dim parsed As Guid
        ' Unparseable input and the all-zero GUID are both rejected.
        If Not Guid.TryParse(value, parsed) OrElse parsed = Guid.Empty Then
            Return False
        End If

        ' Rejects UUIDs made only of F digits and dashes, since trimming F leaves nothing.
        Return value.Replace("-", String.Empty).Trim("F"c).Length > 0
    End Function

    Private Shared Function IsUsableValue(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso
            Not RejectedValues.Contains(Normalize(value))
    End Function

End Class
