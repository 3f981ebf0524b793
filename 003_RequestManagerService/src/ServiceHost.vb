' Runs the request manager as a Windows service that hosts an OWIN HTTP endpoint in front of a
' request worker. OnStart creates the worker, registers it with Startup, opens the listener and
' then starts the worker only if the data provider configuration is valid, so a bad configuration
' leaves the HTTP side up in a degraded mode. OnStop undoes this in reverse, closing the listener
' before the worker. StartInteractive and StopInteractive run the same path from a console, where
' the address is forced to a local one.
Imports System.ServiceProcess
Imports System.IO
Imports Microsoft.Owin.Hosting
Imports RequestManager.Controller
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class ServiceHost
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Created in OnStart and registered with Startup; released and cleared in OnStop.
    ''' </summary>
    Private _worker As RequestManager.Controller.IRequestWorker
    ''' <summary>
    ''' Listener handle from WebApp.Start; disposing it stops accepting requests.
    ''' </summary>
    Private _http As IDisposable

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'ServiceHost overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServiceToRun() As System.ServiceProcess.ServiceBase

        ' All services in a project with multiple services can be run from
        ' here. Modify this code to specify the services you want to run.
        ServiceToRun = New System.ServiceProcess.ServiceBase() {New ServiceHost}

        ' Blocks while the service control manager drives OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServiceToRun)
    End Sub

    'Required by the Windows Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ServiceName = "Service1"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Encryption settings are only validated when running as a real service; console runs
            ' skip this step.
            If Not Environment.UserInteractive Then
                EncryptionHelper.ValidateConfiguration()
            End If

            _worker = New RequestWorker()
            ' A configuration error is reported but not thrown, so startup continues without
            ' starting the worker.
            Dim configurationError As String = DataProviderFactory.GetConfigurationError()
            If Not String.IsNullOrWhiteSpace(configurationError) Then
                WriteHostEvent("CONFIGURATION ERROR: " & configurationError, EventLogEntryType.Error)
                If Environment.UserInteractive Then
                    Console.WriteLine("CONFIGURATION ERROR: " & configurationError)
                    Console.WriteLine("The service is running in degraded mode. Requests are disabled until the configuration is corrected.")
                End If
            End If
            ' Registered even in degraded mode, and before the listener opens.
            Startup.SetWorker(_worker)

            Dim protocol As String = GetServiceConfig("Service-Protocol", "https")
            Dim port As String = GetServiceConfig("Service-Port", "9001")
            Dim hostname As String = GetServiceConfig("Service-Hostname", "+")

            If Environment.UserInteractive Then
                protocol = "http"
                hostname = "localhost"
                port = "9101"
            End If

            Dim baseAddress As String = protocol & "://" & hostname & ":" & port
            _http = WebApp.Start(Of Startup)(baseAddress)

            If String.IsNullOrWhiteSpace(configurationError) Then
                _worker.Start()
            End If

            WriteHostEvent("CONTROLLER LISTENING ON " & baseAddress, EventLogEntryType.Information)
            If Environment.UserInteractive Then
                Console.WriteLine("CONTROLLER LISTENING ON " & baseAddress)
                Console.WriteLine("Settings.xml: " & GlobalUtility.XmlConfigDirectory & "Settings.xml")
                Console.WriteLine("Data provider: " & GetServiceConfig("DataProvider-ProviderType", "unknown"))
            End If
        Catch ex As Exception
            WriteHostEvent("CONTROLLER FAILED: " & ex.ToString(), EventLogEntryType.Error)
            ' Closes a listener that may already be open, then rethrows so the start is reported
            ' as failed.
            _http?.Dispose()
            _http = Nothing
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' The HTTP host is disposed first, so no request reaches the worker while it is disposed.
        _http?.Dispose()
        _http = Nothing

        ' A disposable worker gets Dispose instead of Stop; Stop is only called on a worker that
        ' is not disposable.
        Dim disposableWorker As IDisposable = TryCast(_worker, IDisposable)
        If disposableWorker IsNot Nothing Then
            disposableWorker.Dispose()
        Else
            _worker?.Stop()
        End If
        _worker = Nothing

        ' Clears Startup's reference, then shuts down logging as the final step.
        Startup.SetWorker(Nothing)
        Controller.Logger.ShutdownLogging()
    End Sub

    Public Sub TestStart()
        StartInteractive()
    End Sub

    Public Sub StartInteractive()
        ' Runs the service start path in-process with no arguments; the console overrides in
        ' OnStart apply whenever the process is interactive.
        OnStart(Array.Empty(Of String)())
    End Sub

    Public Sub StopInteractive()
        OnStop()
    End Sub

    Private Shared Function GetServiceConfig(path As String, defaultValue As String) As String
        Try
            ' Any exception or blank value falls back to the default; non-blank values are
            ' trimmed, so " 9002 " gives "9002".
            Dim value As String = Controller.Settings.GetConfigXML(path)?.Value
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Catch
        End Try

        Return defaultValue
    End Function

    Private Sub WriteHostEvent(message As String, entryType As EventLogEntryType)
        ' Writes to the service's event log; if that throws, the message goes to the application
        ' logger at Error or Info level, and a failure there is swallowed so reporting never
        ' raises out of OnStart's catch block.
        Try
            EventLog.WriteEntry(message, entryType)
        Catch
            Try
                If entryType = EventLogEntryType.Error Then
                    Controller.Logger.Logger.Error(message)
                Else
                    Controller.Logger.Logger.Info(message)
                End If
            Catch
            End Try
        End Try
    End Sub
End Class
