' Reports and installs the product licence, deciding whether the application runs in demo,
' production or expired mode. GetStatus and ValidateLicenseContent build the same status
' dictionary: they start with demo defaults, check that the vendor public key and a signed licence
' can be read, and then call ValidateWithCore. ValidateWithCore checks the licence against this
' machine's fingerprint, which is built from WMI values. Every failure path ends in WithReason,
' which records the message and switches the state to expired when isExpired has been set.
' InstallLicense validates the content before writing it atomically into the CommonApplicationData
' licence folder, then re-reads the installed status through GetStatus.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Management
Imports ProductLicensing
Imports Newtonsoft.Json

Namespace Administration
    Public NotInheritable Class LicenseAdministrationService
        Private Sub New()
        End Sub

        Private Const ProductLicenseFileName As String = "RequestManager.license"
        Private Const VendorPublicKeyFileName As String = "vendor-public-key.json"
        Private Const ProductCode As String = "RequestManager"
        ''' <summary>
        ''' 1 MiB, or 1,048,576 bytes, measured as UTF-8 bytes of the licence text and not as
        ''' characters.
        ''' </summary>
        Private Const MaximumLicenseFileSizeBytes As Integer = 1024 * 1024

        ''' <summary>
        ''' Only checks that a licence file exists in one of the FindCandidate locations, not that
        ''' it is valid.
        ''' </summary>
        Public Shared Function IsConfigured() As Boolean
            Return FindFile(ProductLicenseFileName) IsNot Nothing
        End Function

        Public Shared Function GetStatus() As Dictionary(Of String, Object)
            ' Starts from demo defaults so that every early return reports demo unless a later
            ' step overwrites the fields.
            Dim status As New Dictionary(Of String, Object) From {
                {"licenseConfigured", IsConfigured()},
                {"licenseValid", False},
                {"licenseState", "demo"},
                {"versionType", "DEMO"},
                {"isDemo", True},
                {"isExpired", False},
                {"licenseId", ""},
                {"edition", ""},
                {"expirationDate", ""},
                {"licenseReason", "Licence absente ou non configurée."}
            }

            ' With no licence file the defaults are returned as they are, including the "licence
            ' absent" reason.
            If Not IsConfigured() Then Return status

            Try
                Dim vendorKeyPath = FindVendorPublicKey()
                Dim licensePath = FindFile(ProductLicenseFileName)

                If vendorKeyPath Is Nothing Then
                    Return WithReason(status, "Clé publique du fournisseur absente.")
                End If
                If licensePath Is Nothing Then
                    Return WithReason(status, "Fichier de licence absent.")
                End If

                Dim vendorKey = JsonConvert.DeserializeObject(Of PublicKeyMaterial)(File.ReadAllText(vendorKeyPath))
                Dim signedLicense = JsonConvert.DeserializeObject(Of SignedLicense)(File.ReadAllText(licensePath))

                If vendorKey Is Nothing OrElse String.IsNullOrWhiteSpace(vendorKey.Modulus) OrElse String.IsNullOrWhiteSpace(vendorKey.Exponent) Then
                    Return WithReason(status, "Clé publique du fournisseur invalide.")
                End If
                If signedLicense Is Nothing OrElse signedLicense.Payload Is Nothing Then
                    Return WithReason(status, "Signature de licence invalide.")
                End If

                ' The expiry flag is copied before WithReason runs, because WithReason reads it to
                ' decide between the demo and expired states.
                Dim validation = ValidateWithCore(signedLicense, vendorKey)
                If Not validation.IsValid Then
                    status("isExpired") = validation.IsExpired
                    Return WithReason(status, validation.Reason)
                End If

                ' These fields are filled only after a successful validation, so a failed licence
                ' never exposes its id, edition or date.
                status("licenseId") = If(signedLicense.Payload.LicenseId, "")
                status("edition") = If(signedLicense.Payload.Edition, "")
                status("expirationDate") = FormatDate(signedLicense.Payload.ValidUntilUtc)
                status("licenseValid") = True
                status("licenseState") = "production"
                status("versionType") = "PROD"
                status("isDemo") = False
                status("licenseReason") = "Licence signée valide."
            Catch ex As Exception
                Logger.Log.Warn("LicenseAdministrationService.GetStatus: " & ex.Message)
                Return WithReason(status, "La validation de licence a échoué.")
            End Try

            Return status
        End Function

        ''' <summary>
        ''' Missing or Nothing status counts as demo. An expired licence returns False before
        ''' licenseValid is checked. For example, {licenseConfigured=True, isExpired=True,
        ''' licenseValid=False} gives False, while the same dictionary with isExpired=False gives
        ''' True.
        ''' </summary>
        Public Shared Function IsDemoMode(status As IDictionary(Of String, Object)) As Boolean
            If status Is Nothing Then Return True
            If status.ContainsKey("licenseConfigured") AndAlso Not Convert.ToBoolean(status("licenseConfigured"), CultureInfo.InvariantCulture) Then
                Return True
            End If
            If status.ContainsKey("isExpired") AndAlso Convert.ToBoolean(status("isExpired"), CultureInfo.InvariantCulture) Then
                Return False
            End If
            If Not status.ContainsKey("licenseValid") Then
                Return True
            End If
            Return Not Convert.ToBoolean(status("licenseValid"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' True when at least one enabled user with a username holds roles that together grant "F"
        ''' access on both AdminUsers and AdminRoles. The two menus may come from different roles: a
        ''' user with role A (AdminUsers=F) and role B (AdminRoles=F) qualifies.
        ''' </summary>
        Public Shared Function HasActiveAdministrator(users As IEnumerable(Of UserData), roles As IEnumerable(Of RoleData)) As Boolean
            If users Is Nothing OrElse roles Is Nothing Then Return False
            ' Every role with a non-blank Id is kept here. Whether a role is administrative is
            ' decided only by the permission check below.
            Dim adminRoles = roles.Where(Function(role) role IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(role.Id)).ToList()
            Return users.Any(Function(user)
                                 If user Is Nothing OrElse user.Disabled OrElse String.IsNullOrWhiteSpace(user.Username) OrElse user.Roles Is Nothing Then Return False
                                 ' Role ids are matched case-insensitively, so a user holding
                                 ' "admin" matches a role whose Id is "Admin".
                                 Dim permissions = adminRoles.Where(Function(role) user.Roles.Any(Function(roleId) String.Equals(roleId, role.Id, StringComparison.OrdinalIgnoreCase))).ToList()
                                 Return {"AdminUsers", "AdminRoles"}.All(Function(menu) permissions.Any(Function(role)
                                                                                                            If role.Permissions Is Nothing Then Return False
                                                                                                            Return role.Permissions.Any(Function(permission)
                                                                                                                                             Return permission IsNot Nothing AndAlso
                                                                                                                                                String.Equals(permission.Menu, menu, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                                                                                String.Equals(permission.Access, "F", StringComparison.OrdinalIgnoreCase)
                                                                                                                                         End Function)
                                                                                                        End Function))
                             End Function)
        End Function

        ''' <summary>
        ''' Throws InvalidDataException with the validation reason rather than returning a status,
        ''' so an invalid licence never overwrites an installed one.
        ''' </summary>
        Public Shared Function InstallLicense(licenseContent As String) As Dictionary(Of String, Object)
            If String.IsNullOrWhiteSpace(licenseContent) Then
                Throw New InvalidDataException("Le fichier de licence est vide.")
            End If

            Dim contentBytes = Text.Encoding.UTF8.GetByteCount(licenseContent)
            If contentBytes > MaximumLicenseFileSizeBytes Then
                Throw New InvalidDataException("Le fichier de licence dépasse la taille maximale permise.")
            End If

            Dim validation = ValidateLicenseContent(licenseContent)
            If Not CBool(validation("licenseValid")) Then
                Throw New InvalidDataException(CStr(validation("licenseReason")))
            End If

            ' The same folder that FindFile searches first, so the GetStatus call at the end sees
            ' the file just written.
            Dim licenseDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ProductCode, "License")
            Directory.CreateDirectory(licenseDirectory)
            Dim destinationPath = Path.Combine(licenseDirectory, ProductLicenseFileName)
            ' A GUID-named temporary file in the target folder lets the final Replace or Move
            ' happen within one volume, and concurrent installs do not share a temporary path.
            Dim temporaryPath = Path.Combine(licenseDirectory, ProductLicenseFileName & "." & Guid.NewGuid().ToString("N") & ".tmp")
            Dim backupPath = destinationPath & ".backup"
            Try
                File.WriteAllText(temporaryPath, licenseContent, Text.Encoding.UTF8)
                If File.Exists(destinationPath) Then
                    ' Replaces the existing licence in one step and keeps the previous one as a
                    ' ".backup" file next to it.
                    File.Replace(temporaryPath, destinationPath, backupPath, True)
                Else
                    File.Move(temporaryPath, destinationPath)
                End If
            Finally
                ' Removes the temporary file if the Replace or Move failed, and does nothing after
                ' a successful move.
                If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            End Try
            Logger.Log.Info("LicenseAdministrationService: A valid license was installed.")
            Return GetStatus()
        End Function

        ''' <summary>
        ''' Mirrors GetStatus but validates the supplied text instead of the file on disk.
        ''' licenseConfigured starts as True because content is present, and the default reason is
        ''' "Licence invalide."
        ''' </summary>
        Private Shared Function ValidateLicenseContent(licenseContent As String) As Dictionary(Of String, Object)
            Dim status As New Dictionary(Of String, Object) From {
                {"licenseConfigured", True},
                {"licenseValid", False},
                {"licenseState", "demo"},
                {"versionType", "DEMO"},
                {"isDemo", True},
                {"isExpired", False},
                {"licenseId", ""},
                {"edition", ""},
                {"expirationDate", ""},
                {"licenseReason", "Licence invalide."}
            }

            Try
                Dim vendorKeyPath = FindVendorPublicKey()
                If vendorKeyPath Is Nothing Then
                    Return WithReason(status, "Clé publique du fournisseur absente.")
                End If
                Dim vendorKey = JsonConvert.DeserializeObject(Of PublicKeyMaterial)(File.ReadAllText(vendorKeyPath))
                Dim signedLicense = JsonConvert.DeserializeObject(Of SignedLicense)(licenseContent)
                If vendorKey Is Nothing OrElse String.IsNullOrWhiteSpace(vendorKey.Modulus) OrElse String.IsNullOrWhiteSpace(vendorKey.Exponent) Then
                    Return WithReason(status, "Clé publique du fournisseur invalide.")
                End If
                If signedLicense Is Nothing OrElse signedLicense.Payload Is Nothing Then
                    Return WithReason(status, "Signature de licence invalide.")
                End If
                Dim validation = ValidateWithCore(signedLicense, vendorKey)
                If Not validation.IsValid Then
                    status("isExpired") = validation.IsExpired
                    Return WithReason(status, validation.Reason)
                End If

                status("licenseId") = If(signedLicense.Payload.LicenseId, "")
                status("edition") = If(signedLicense.Payload.Edition, "")
                status("expirationDate") = FormatDate(signedLicense.Payload.ValidUntilUtc)
                status("licenseValid") = True
                status("licenseState") = "production"
                status("versionType") = "PROD"
                status("isDemo") = False
                status("licenseReason") = "Licence signée valide."
            Catch ex As Exception
                Logger.Log.Warn("LicenseAdministrationService.ValidateLicenseContent: " & ex.Message)
                Return WithReason(status, "La validation de licence a échoué.")
            End Try
            Return status
        End Function

        ''' <summary>
        ''' Mutates and returns the same dictionary. When isExpired is True the state becomes
        ''' "expired" with versionType PROD and isDemo False, so an expired licence is reported as a
        ''' lapsed production licence rather than demo.
        ''' </summary>
        Private Shared Function WithReason(result As Dictionary(Of String, Object), reason As String) As Dictionary(Of String, Object)
            result("licenseReason") = reason
            If CBool(result("isExpired")) Then
                result("licenseState") = "expired"
                result("versionType") = "PROD"
                result("isDemo") = False
            End If
            Return result
        End Function

        ''' <summary>
        ''' Binds the licence to product code, machine version, machine fingerprint and the current
        ''' UTC time. A failure to read the machine identity becomes an invalid result with a
        ''' hardware-identity reason, not an exception.
        ''' </summary>
        Private Shared Function ValidateWithCore(signedLicense As SignedLicense, vendorKey As PublicKeyMaterial) As LicenseValidationResult
            Try
                Dim identity = ReadLocalMachineIdentity()
                Return LicenseValidator.ValidateForProduct(
                    signedLicense,
                    vendorKey,
                    ProductCode,
                    identity.Version,
                    identity.Fingerprint,
                    DateTime.UtcNow)
            Catch ex As Exception
                Logger.Log.Warn("LicenseAdministrationService.ReadLocalMachineIdentity: " & ex.Message)
                Return New LicenseValidationResult With {
                    .IsValid = False,
                    .Reason = "Impossible de lire l’identité matérielle de ce poste."
                }
            End Try
        End Function

        ''' <summary>
        ''' The fingerprint combines the product code, machine name, the system product UUID and the
        ''' BIOS serial number. Any of these WMI values may be empty when WMI returns nothing.
        ''' </summary>
        Private Shared Function ReadLocalMachineIdentity() As MachineIdentityResult
            Dim machineUuid = ReadWmiValue("Win32_ComputerSystemProduct", "UUID")
            Dim motherboardSerial = ReadWmiValue("Win32_BIOS", "SerialNumber")
            Return MachineIdentityCalculator.Calculate(ProductCode, Environment.MachineName, machineUuid, motherboardSerial)
        End Function

        ''' <summary>
        ''' Returns the trimmed property of the first WMI instance only. It returns "" when there
        ''' are no instances or the property is Nothing. The item is disposed as the Return leaves
        ''' its Using block.
        ''' </summary>
        Private Shared Function ReadWmiValue(className As String, propertyName As String) As String
            Using searcher As New ManagementObjectSearcher("SELECT " & propertyName & " FROM " & className)
                Using collection = searcher.Get()
                    For Each item As ManagementObject In collection
                        Using item
                            Dim value = item(propertyName)
                            Return If(value Is Nothing, "", Convert.ToString(value, CultureInfo.InvariantCulture)).Trim()
                        End Using
                    Next
                End Using
            End Using
            Return ""
        End Function

        Private Shared Function FindVendorPublicKey() As String
            ' Because of the True flag, the XML configuration directory is searched before the
            ' application folders.
            Return FindCandidate(VendorPublicKeyFileName, GlobalUtility.XmlConfigDirectory, True)
        End Function

        Private Shared Function FindFile(fileName As String) As String
            Return FindCandidate(fileName, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ProductCode, "License"), True)
        End Function

        ''' <summary>
        ''' Returns the first existing path in a fixed order, or Nothing. With
        ''' preferAdditionalDirectory=True the order is additionalDirectory, then the application
        ''' base directory, then its Config subfolder. With False the extra directory is tried last,
        ''' and it is skipped when blank.
        ''' </summary>
        Private Shared Function FindCandidate(fileName As String, Optional additionalDirectory As String = Nothing, Optional preferAdditionalDirectory As Boolean = False) As String
            Dim candidates As New List(Of String)
            If preferAdditionalDirectory AndAlso Not String.IsNullOrWhiteSpace(additionalDirectory) Then
                candidates.Add(Path.Combine(additionalDirectory, fileName))
            End If
            candidates.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName))
            candidates.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", fileName))
            If Not preferAdditionalDirectory AndAlso Not String.IsNullOrWhiteSpace(additionalDirectory) Then
                candidates.Add(Path.Combine(additionalDirectory, fileName))
            End If
            Return candidates.FirstOrDefault(Function(candidatePath) File.Exists(candidatePath))
        End Function

        ''' <summary>
        ''' Reads the date as UTC when it has no offset, or converts it to UTC when it has one, and
        ''' keeps only the date. For example, "2030-06-15T23:30:00-02:00" becomes 2030-06-16 01:30
        ''' UTC, giving "2030-06-16". Unparseable or Nothing input gives "".
        ''' </summary>
        Private Shared Function FormatDate(value As String) As String
            Dim parsed As DateTime
            If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, parsed) Then
                Return parsed.ToUniversalTime().ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            Return ""
        End Function
    End Class
End Namespace
