Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encryption helper for storing sensitive database credentials
''' Uses AES-256 encryption with a configured external key source.
''' </summary>
Public Class EncryptionHelper
    Private Const CurrentCipherPrefix As String = "v2:"
    ''' <summary>
    ''' The salt comes from the machine and account names, so a value decrypts only under the same
    ''' machine name and user name that encrypted it. Rfc2898DeriveBytes needs 8 bytes: a shorter
    ''' salt is padded with zero bytes, a longer one is used as it is.
    ''' </summary>
    Private Shared ReadOnly salt As Byte() = PadSalt(Encoding.UTF8.GetBytes(Environment.MachineName & Environment.UserName))
    Private Shared ReadOnly legacyEncryptionKey As String = "LEGACY_ENCRYPTION_KEY_PLACEHOLDER"
    
    ''' <summary>
    ''' Encrypts a string value using AES Encryption backed by the configured external key source.
    ''' </summary>
    ''' <param name="plainText">The text to encrypt</param>
    ''' <returns>Base64 encoded encrypted string</returns>
    Public Shared Function Encrypt(plainText As String) As String
        ' Empty input skips the key file entirely, so empty settings work without one.
        If String.IsNullOrEmpty(plainText) Then Return plainText
        
        Try
            Dim encryptionKey = ReadConfiguredEncryptionKey()
            ' Base64 never contains ':', so the prefix cannot clash with the cipher text.
            Return CurrentCipherPrefix & EncryptWithKey(plainText, encryptionKey)
        Catch ex As Exception
            Logger.Log.Error("EncryptionHelper.Encrypt failed: " & ex.Message)
            ' Key-file errors are also wrapped here, so callers find the FileNotFoundException or
            ' InvalidDataException as the InnerException.
            Throw New Exception("Failed to encrypt data", ex)
        End Try
    End Function
    
    ''' <summary>
    ''' Decrypts an encrypted string using AES Encryption
    ''' </summary>
    ''' <param name="encryptedText">Base64 encoded encrypted string</param>
    ''' <returns>Decrypted plain text</returns>
    Public Shared Function Decrypt(encryptedText As String) As String
        If String.IsNullOrEmpty(encryptedText) Then Return encryptedText

        Try
            ' Only values carrying the prefix use the key file. Everything else goes to the legacy
            ' key.
            If encryptedText.StartsWith(CurrentCipherPrefix, StringComparison.Ordinal) Then
                Dim encryptionKey = ReadConfiguredEncryptionKey()
                Return DecryptWithKey(encryptedText.Substring(CurrentCipherPrefix.Length), encryptionKey)
            End If

            Return DecryptWithKey(encryptedText, legacyEncryptionKey)
        Catch ex As Exception
            Logger.Log.Error("EncryptionHelper.Decrypt failed: " & ex.Message)
            Throw New Exception("Failed to decrypt data", ex)
        End Try
    End Function
    
    ''' <summary>
    ''' Checks if a string appears to be encrypted
    ''' </summary>
    ''' <param name="value">The string to check</param>
    ''' <returns>True if the string appears to be encrypted (base64 with expected length)</returns>
    Public Shared Function IsEncrypted(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False

        Try
            If value.StartsWith(CurrentCipherPrefix, StringComparison.Ordinal) Then
                value = value.Substring(CurrentCipherPrefix.Length)
            End If

            ' Try to decode from Base64
            Dim data = Convert.FromBase64String(value)
            ' AES encrypted data should be at least 16 bytes (1 block)
            Return data.Length >= 16
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Throws the same exceptions as the key read, so startup can check the key file before any
    ''' value is touched.
    ''' </summary>
    Public Shared Sub ValidateConfiguration()
        ReadConfiguredEncryptionKey()
    End Sub

    Private Shared Function PadSalt(salt As Byte()) As Byte()
        If salt.Length < 8 Then Array.Resize(salt, 8)
        Return salt
    End Function

    Private Shared Function ReadConfiguredEncryptionKey() As String
        Dim keyFilePath = OperationalSettings.GetString("Security", "EncryptionKeyFilePath", String.Empty)
        If String.IsNullOrWhiteSpace(keyFilePath) Then
            Throw New InvalidOperationException("Security/EncryptionKeyFilePath is required. Configure a protected external encryption key file.")
        End If

        Dim resolvedPath = Environment.ExpandEnvironmentVariables(keyFilePath)
        If Not Path.IsPathRooted(resolvedPath) Then
            ' Relative paths resolve against the application base directory, not the working
            ' directory.
            resolvedPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, resolvedPath))
        End If

        If Not File.Exists(resolvedPath) Then
            Throw New FileNotFoundException("The configured encryption key file was not found.", resolvedPath)
        End If

        ' Trimming happens before the length check, so a trailing newline in the file does not
        ' count toward the 32 characters.
        Dim encryptionKey = File.ReadAllText(resolvedPath, Encoding.UTF8).Trim()
        If encryptionKey.Length < 32 Then
            Throw New InvalidDataException("The encryption key file must contain at least 32 characters.")
        End If

        Return encryptionKey
    End Function
    
    ''' <summary>
    ''' Encrypts using a custom encryption key (for special cases)
    ''' </summary>
    ''' <param name="plainText">The text to encrypt</param>
    ''' <param name="key">Custom encryption key</param>
    ''' <returns>Base64 encoded encrypted string</returns>
    Public Shared Function EncryptWithKey(plainText As String, key As String) As String
        If String.IsNullOrEmpty(plainText) Then Return plainText
        If String.IsNullOrEmpty(key) OrElse key.Length < 16 Then
            Throw New ArgumentException("Encryption key must be at least 16 characters")
        End If
        
        Try
            Using aes As Aes = Aes.Create()
                ' The key, salt and iteration count together fix the AES key. Changing any of them
                ' makes stored values unreadable.
                Dim keyDerivation As New Rfc2898DeriveBytes(key, salt, 10000)
                aes.Key = keyDerivation.GetBytes(32) ' AES-256
                ' The IV is read from the same derivation right after the 32 key bytes.
                ' EncryptWithKey and DecryptWithKey must draw 32 then 16 bytes in this order, or
                ' decryption breaks.
                aes.IV = keyDerivation.GetBytes(16)  ' 128-bit IV
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                
                Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                    Dim plainBytes() As Byte = Encoding.UTF8.GetBytes(plainText)
                    Dim encryptedBytes() As Byte = encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length)
                    Return Convert.ToBase64String(encryptedBytes)
                End Using
            End Using
        Catch ex As Exception
            Logger.Log.Error("EncryptionHelper.EncryptWithKey failed: " & ex.Message)
            Throw New Exception("Failed to encrypt data with custom key", ex)
        End Try
    End Function
    
    ''' <summary>
    ''' Decrypts using a custom encryption key (for special cases)
    ''' </summary>
    ''' <param name="encryptedText">Base64 encoded encrypted string</param>
    ''' <param name="key">Custom encryption key used for encryption</param>
    ''' <returns>Decrypted plain text</returns>
    Public Shared Function DecryptWithKey(encryptedText As String, key As String) As String
        If String.IsNullOrEmpty(encryptedText) Then Return encryptedText
        If String.IsNullOrEmpty(key) OrElse key.Length < 16 Then
            Throw New ArgumentException("Encryption key must be at least 16 characters")
        End If
        
        Try
            Using aes As Aes = Aes.Create()
                Dim keyDerivation As New Rfc2898DeriveBytes(key, salt, 10000)
                aes.Key = keyDerivation.GetBytes(32) ' AES-256
                aes.IV = keyDerivation.GetBytes(16)  ' 128-bit IV
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                
                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedText)
                    ' A wrong key or salt normally surfaces here as a padding error.
                    Dim plainBytes() As Byte = decryptor.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)
                    Return Encoding.UTF8.GetString(plainBytes)
                End Using
            End Using
        Catch ex As Exception
            Logger.Log.Error("EncryptionHelper.DecryptWithKey failed: " & ex.Message)
            Throw New Exception("Failed to decrypt data with custom key", ex)
        End Try
    End Function
End Class
