<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Helpers of the service tests: one in-process service on port 9101, HTTP calls and request bodies.
Friend Module Api
    Friend Const Port As Integer = 9101

    Friend Function StartHost(Optional configure As Action(Of ServiceTestHost) = Nothing) As ServiceTestHost
        Dim host As New ServiceTestHost(Port)
        configure?.Invoke(host)
        host.Start()
        Return host
    End Function

    ''' <summary>Sends a call (a body is always sent for non-GET calls, Mono's listener needs its length).</summary>
    Friend Async Function Send(http As HttpClient, method As String, path As String, Optional body As String = Nothing) As Task(Of (Status As Integer, Body As String))
        Using message As New HttpRequestMessage(New HttpMethod(method), path)
            If method <> "GET" Then message.Content = New StringContent(If(body, ""), Encoding.UTF8, "application/json")
            Using response = Await http.SendAsync(message)
                Return (CInt(response.StatusCode), Await response.Content.ReadAsStringAsync())
            End Using
        End Using
    End Function

    ''' <summary>A complete request definition whose source is a REST GET of the service's own version status.</summary>
    Friend Function RequestJson(key As String, Optional title As String = "Version", Optional force As Boolean = False) As String
        Dim definition = JObject.Parse("{""ExecutionStatus"":""Active"",
            ""Data"":{""SourceType"":""WebService"",""WebServiceType"":""rest"",""WebServiceMethod"":""GET"",""MaxPages"":1,""SourceTimeoutSeconds"":30},
            ""Execution"":{""DaysOfWeek"":""1234567"",""SpecificDays"":"""",""StartTime"":""00:00"",""EndTime"":""23:59"",""Interval"":""1""},
            ""Output"":{""Type"":""Simple Mail"",""MailTO"":""to@example.org"",""MailFrom"":""rm@example.org"",""MailCC"":"""",""MailBCC"":"""",""MailNoDATA"":"""",""XsltFileName"":"""",""HTML_Top"":"""",""HTML_Bottom"":"""",""StoreResult"":true}}")
        definition("Key") = key
        definition("Title") = title
        definition("Data")("WebServiceUrl") = "http://127.0.0.1:" & Port & "/administration/version/status"
        definition("Execution")("Force") = force
        Return definition.ToString()
    End Function

    ''' <summary>Waits until the worker has recorded an execution of the request, and returns it.</summary>
    Friend Async Function WaitForExecution(http As HttpClient, key As String) As Task(Of JObject)
        For attempt = 1 To 60
            Dim rows = JArray.Parse((Await Send(http, "GET", "requests/status")).Body)
            Dim row = rows.OfType(Of JObject).FirstOrDefault(Function(r) CStr(r("RequestKey")) = key)
            If row IsNot Nothing Then Return row
            Await Task.Delay(500)
        Next
        Throw New TimeoutException("No execution of " & key)
    End Function
End Module
