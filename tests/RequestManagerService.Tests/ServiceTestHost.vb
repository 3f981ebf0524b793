Imports System.IO
Imports System.Net.Http
Imports System.Xml.Linq
Imports RequestManager.Service

''' <summary>
''' Test helper shared by the test projects (linked with Compile Include=... Link=...): runs the real
''' service in-process through ServiceHost.TestStart on the caller's port, with the Config shipped in
''' 003_RequestManagerService/src/Config copied to BaseDirectory\Config, where the controller looks.
''' Change settings and files between New and Start; a setting changed after Start is reloaded too.
''' </summary>
Public NotInheritable Class ServiceTestHost
    Implements IDisposable

    ''' <summary>The first administrator of the shipped Users.xml (role "administrator").</summary>
    Public Const AdminUser As String = "admin"

    ''' <summary>Files the service creates while it runs; New deletes them so each host starts empty.</summary>
    Private Shared ReadOnly StateFiles As String() = {"Groups.xml", "Connections.xml", "Files.xml", "RequestHistory.xml", "RequestSharing.xml", "SourceCheckpoints.xml", "RequestsExecutionResults.xml"}

    Private _service As ServiceHost

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property BaseAddress As String

    Public Shared ReadOnly Property BaseDirectory As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Property ConfigDirectory As String = Path.Combine(BaseDirectory, "Config")
    Public Shared ReadOnly Property KeyFilePath As String = Path.Combine(BaseDirectory, "encryption.key")

    ''' <summary>
    ''' Resets BaseDirectory\Config to the shipped files, then points Service/Port at the given port,
    ''' Service/Hostname at 127.0.0.1, turns mail off and puts ResultCenter/Root under BaseDirectory.
    ''' </summary>
    Public Sub New(port As Integer)
        Me.Port = port
        BaseAddress = "http://127.0.0.1:" & port & "/"
        Directory.CreateDirectory(ConfigDirectory)
        For Each stateFile In StateFiles
            File.Delete(Path.Combine(ConfigDirectory, stateFile))
            File.Delete(Path.Combine(BaseDirectory, stateFile))
        Next
        For Each template In Directory.GetFiles(FindShippedConfig(), "*.xml")
            File.Copy(template, Path.Combine(ConfigDirectory, Path.GetFileName(template)), True)
        Next
        SetSetting("Service", "Port", port.ToString())
        SetSetting("Service", "Hostname", "127.0.0.1")
        SetSetting("Email", "Enabled", "false")
        SetSetting("ResultCenter", "Root", Path.Combine(BaseDirectory, "Results"))
    End Sub

    ''' <summary>Sets (or adds) Section/Key in Config\Settings.xml and makes the controller reload it.</summary>
    Public Sub SetSetting(section As String, key As String, value As String)
        Dim path = IO.Path.Combine(ConfigDirectory, "Settings.xml")
        Dim doc = XDocument.Load(path)
        Dim sectionElement = doc.Root.Elements("Section").FirstOrDefault(Function(e) CStr(e.Attribute("name")) = section)
        If sectionElement Is Nothing Then
            sectionElement = New XElement("Section", New XAttribute("name", section))
            doc.Root.Add(sectionElement)
        End If
        Dim setting = sectionElement.Elements("Setting").FirstOrDefault(Function(e) CStr(e.Attribute("key")) = key)
        If setting Is Nothing Then
            setting = New XElement("Setting", New XAttribute("key", key))
            sectionElement.Add(setting)
        End If
        setting.SetAttributeValue("value", value)
        doc.Save(path)
        RequestManager.Controller.Settings.ReloadConfig()
    End Sub

    ''' <summary>Replaces (or adds) a file of Config, e.g. Users.xml, DataRequests.xml.</summary>
    Public Sub WriteConfigFile(fileName As String, content As String)
        File.WriteAllText(Path.Combine(ConfigDirectory, fileName), content)
    End Sub

    ''' <summary>Creates the encryption key file when missing (as the README's start command does) and starts the service.</summary>
    Public Sub Start()
        If Not File.Exists(KeyFilePath) Then
            File.WriteAllText(KeyFilePath, Convert.ToBase64String(Guid.NewGuid().ToByteArray()) & Convert.ToBase64String(Guid.NewGuid().ToByteArray()))
        End If
        Dim service As New ServiceHost()
        service.TestStart()
        _service = service
    End Sub

    Public Sub [Stop]()
        If _service Is Nothing Then Return
        _service.StopInteractive()
        _service = Nothing
    End Sub

    ''' <summary>A client for BaseAddress (no proxy) sending X-Current-User; Nothing sends no user.</summary>
    Public Function Client(Optional user As String = AdminUser) As HttpClient
        Dim http As New HttpClient(New HttpClientHandler With {.UseProxy = False}) With {.BaseAddress = New Uri(BaseAddress), .Timeout = TimeSpan.FromSeconds(60)}
        If user IsNot Nothing Then http.DefaultRequestHeaders.Add("X-Current-User", user)
        Return http
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Shared Function FindShippedConfig() As String
        Dim folder = New DirectoryInfo(BaseDirectory)
        While folder IsNot Nothing
            Dim candidate = Path.Combine(folder.FullName, "003_RequestManagerService", "src", "Config")
            If File.Exists(Path.Combine(candidate, "Settings.xml")) Then Return candidate
            folder = folder.Parent
        End While
        Throw New DirectoryNotFoundException("003_RequestManagerService/src/Config not found above " & BaseDirectory)
    End Function
End Class
