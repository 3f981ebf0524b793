' D4 and D5. Config/Settings.xml points Security/EncryptionKeyFilePath at test-encryption.key beside the
' test assembly; the tests write, shorten and remove that file.
Public Class SecretsAndLoggingTests

    Private Shared ReadOnly KeyFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "test-encryption.key")

    Private Shared Function TryDecrypt(value As String) As String
        ' A wrong key mostly fails on the padding, rarely it yields other bytes.
        Try
            Return EncryptionHelper.Decrypt(value)
        Catch
            Return Nothing
        End Try
    End Function

    <Fact>
    Public Sub D4_ValueEncryptedWithTheKeyFileDecrypts()
        File.WriteAllText(KeyFile, "0123456789abcdef0123456789abcdef" & vbLf)
        Dim cipher = EncryptionHelper.Encrypt("Password=s3cret;")
        Assert.StartsWith("v2:", cipher)
        Assert.True(EncryptionHelper.IsEncrypted(cipher))
        Assert.Equal("Password=s3cret;", EncryptionHelper.Decrypt(cipher))
        ' Another key in the file cannot read the value.
        File.WriteAllText(KeyFile, New String("k"c, 40))
        Assert.NotEqual("Password=s3cret;", TryDecrypt(cipher))
        Assert.Equal("", EncryptionHelper.Encrypt(""))
    End Sub

    <Theory>
    <InlineData(Nothing, GetType(FileNotFoundException))>
    <InlineData("short-key-of-31-characters-long", GetType(InvalidDataException))>
    Public Sub D4_MissingOrShortKeyFileIsRefused(content As String, expected As Type)
        File.Delete(KeyFile)
        If content IsNot Nothing Then File.WriteAllText(KeyFile, content)
        Assert.IsType(expected, Assert.ThrowsAny(Of Exception)(Function() EncryptionHelper.Encrypt("x")).InnerException)
        Assert.IsType(expected, Assert.ThrowsAny(Of Exception)(Function() EncryptionHelper.Decrypt("v2:AAAAAAAAAAAAAAAAAAAAAA==")).InnerException)
        Assert.IsType(expected, Record.Exception(Sub() EncryptionHelper.ValidateConfiguration()))
    End Sub

    <Fact>
    Public Sub D4_LegacyValueDecryptsWithTheBuiltInKeyWithoutKeyFile()
        File.Delete(KeyFile)
        Dim legacy = EncryptionHelper.EncryptWithKey("old secret", "LEGACY_ENCRYPTION_KEY_PLACEHOLDER")
        Assert.False(legacy.StartsWith("v2:"))
        Assert.Equal("old secret", EncryptionHelper.Decrypt(legacy))
        Assert.NotEqual("old secret", TryDecrypt(EncryptionHelper.EncryptWithKey("old secret", "another-sixteen-chars")))
        Assert.Throws(Of ArgumentException)(Function() EncryptionHelper.EncryptWithKey("x", "too-short"))
    End Sub

    <Fact>
    Public Sub D5_LoggedLinesAreReadBackFromFileAndMemory()
        Logger.InitLogger()
        Dim first = "D5-first-" & Guid.NewGuid().ToString("N")
        Dim second = "D5-second-" & Guid.NewGuid().ToString("N")
        Logger.Log.Info(first)
        Dim hidden = "D5-debug-" & Guid.NewGuid().ToString("N")
        Logger.Log.Debug(hidden)
        Logger.Logger.Warn(second)

        ' The file appender writes where Logging/LogFilePath says; the content follows its name. Reading
        ' it keeps the lines, though Logging/AppendToFile is false in the test settings.
        Dim content = Logger.getLogContent()
        Assert.Matches("^.*Logs.RM\.txt\r\n\r\n", content)
        Assert.Contains(first, content)
        Assert.Contains(second, content)
        Assert.DoesNotContain(hidden, content)
        ' The memory appender keeps the newest lines.
        Assert.Contains(first, String.Join("", Logger.getLogContent(5)))
        Dim last = Assert.Single(Logger.getLogContent(1))
        Assert.Contains("WARN", last)
        Assert.Contains(second, last)
        Assert.Empty(Logger.getLogContent(0))
        ' It keeps the newest 1000 lines, not every line since the start.
        For i = 1 To 1000
            Logger.Log.Info("D5-filler")
        Next
        Assert.Equal(1000, Logger.Appender.GetEvents().Length)
    End Sub

    <Fact>
    Public Sub D5_LogStaysInMemoryAndFileAfterLog4netConfigChanges()
        Dim config = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logging", "log4net.config")
        Directory.CreateDirectory(Path.GetDirectoryName(config))
        File.WriteAllText(config, "<configuration><log4net><root><level value=""WARN"" /></root></log4net></configuration>")
        Try
            Logger.ShutdownLogging()
            Logger.InitLogger()
            File.WriteAllText(config, "<configuration><log4net><root><level value=""INFO"" /></root></log4net></configuration>")
            ' Time for a watcher of the file to react.
            Threading.Thread.Sleep(2000)
            Dim line = "D5-after-update-" & Guid.NewGuid().ToString("N")
            Logger.Log.Warn(line)
            Assert.Contains(line, Assert.Single(Logger.getLogContent(1)))
            Assert.Contains(line, Logger.getLogContent())
        Finally
            File.Delete(config)
        End Try
    End Sub
End Class
