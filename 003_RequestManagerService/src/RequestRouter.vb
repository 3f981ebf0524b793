Imports System.Threading.Tasks
Imports Microsoft.Owin
Imports Newtonsoft.Json
Imports System.Linq
Imports System.IO
Imports RequestManager.Controller

Public Class RequestRouter
    ''' <summary>
    ''' Route handlers that Route consults in list order before the worker routes; the first one
    ''' whose CanHandle accepts the lower-cased path and method handles the request alone.
    ''' </summary>
    Private handlers As List(Of IRouteHandler)
    ''' <summary>
    ''' One evaluator instance serves every permission and visibility check this router makes, so
    ''' all handlers apply the same access rules against the user, role and group lists read from
    ''' AdministrationManager.
    ''' </summary>
    Private ReadOnly _accessEvaluator As New RequestAccessEvaluator()
    ''' <summary>
    ''' Used only after a review decision has been stored, to notify users about the new review
    ''' status.
    ''' </summary>
    Private ReadOnly _reviewNotificationService As New ReviewNotificationService()

    ''' <summary>
    ''' Prefixes each message with the class name and appends the details after a colon only when
    ''' they are non-blank, so "Route" with "GET /requests" logs "RequestRouter.Route: GET
    ''' /requests".
    ''' </summary>
    Private Sub LogDebug(methodName As String, Optional details As String = "")
        Try
            If String.IsNullOrWhiteSpace(details) Then
                Logger.Logger.Debug("RequestRouter." & methodName)
            Else
                Logger.Logger.Debug("RequestRouter." & methodName & ": " & details)
            End If
        Catch
            ' Never let logging break request processing.
        End Try
    End Sub

    ''' <summary>
    ''' AdminRouteHandler is the only registered prefix handler; any path it does not claim falls
    ''' through to RouteWorkerRequests.
    ''' </summary>
    Public Sub New()
        handlers = New List(Of IRouteHandler)() From {
            New AdminRouteHandler()
        }
    End Sub

    ''' <summary>
    ''' Returns the JSON body instead of writing it; HandleRequestModification writes the string and
    ''' copies ctx.Response.StatusCode, so the 403 set here reaches the client unchanged.
    ''' </summary>
    Private Function HandleRequestDelete(ctx As IOwinContext, requestKey As String, worker As IRequestWorker) As Task(Of String)
        LogDebug("HandleRequestDelete", "requestKey=" & requestKey)
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)

        ' Edit permission is judged against the stored request for this key, not against anything
        ' in the request body.
        If Not CanEditRequestForUser(worker.GetRequestDetails(requestKey), currentUser) Then
            ctx.Response.StatusCode = 403
            Return Task.FromResult(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
        End If

        ' The worker is paused while the request is removed and restarted in Finally, so a
        ' throwing DeleteRequest still restarts it; the exception then propagates to
        ' HandleRequestModification, which answers 500.
        worker.Stop()
        Try
            worker.DeleteRequest(requestKey, currentUser)
        Finally
            worker.Start()
        End Try
        ' No status code is set on success, so the response keeps whatever status the context
        ' already holds, 200 unless an earlier step changed it.
        ctx.Response.ContentType = "application/json"
        Return Task.FromResult(JsonConvert.SerializeObject(New With {.success = True, .message = "Request deleted successfully", .key = requestKey}))
    End Function

    ''' <summary>
    ''' Takes the caller's name from the X-Current-User header, trimmed; a missing or blank header,
    ''' or any exception while reading it, yields an empty string, which callers treat as "no user".
    ''' </summary>
    Private Function GetCurrentUserFromRequest(ctx As IOwinContext) As String
        Try
            Dim currentUser As String = ctx.Request.Headers("X-Current-User")
            If Not String.IsNullOrWhiteSpace(currentUser) Then Return currentUser.Trim()
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Walks the InnerException chain, keeping each trimmed non-blank message and joining them with
    ''' " | " after removing exact duplicates; outer "Connect failed" with inner "Timeout" and a
    ''' further inner "Timeout" gives "Connect failed | Timeout", and a chain with no messages gives
    ''' "Unknown error".
    ''' </summary>
    Private Shared Function GetExceptionDetails(exception As Exception) As String
        Dim messages As New List(Of String)()
        Dim current As Exception = exception

        While current IsNot Nothing
            If Not String.IsNullOrWhiteSpace(current.Message) Then
                messages.Add(current.Message.Trim())
            End If
            current = current.InnerException
        End While

        If messages.Count = 0 Then Return "Unknown error"
        Return String.Join(" | ", messages.Distinct(StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' Any exception from the evaluator or from reading users, roles or groups produces an empty
    ''' list, so a failure hides every request instead of failing the caller.
    ''' </summary>
    Private Function FilterVisibleRequestsForUser(requestList As List(Of RequestListItem), worker As IRequestWorker, currentUser As String) As List(Of RequestListItem)
        Try
            Return _accessEvaluator.FilterVisibleRequests(requestList, worker, currentUser, AdministrationManager.GetUsers(), AdministrationManager.GetRoles(), AdministrationManager.GetGroups())
        Catch
            Return New List(Of RequestListItem)()
        End Try
    End Function

    ''' <summary>
    ''' Full administration access short-circuits before the request is looked up; otherwise the
    ''' result is visible only if its parent request is visible, and any failure to load that
    ''' request, such as an unknown key, returns False, which HandleDownloadResult reports as 404.
    ''' </summary>
    Private Function CanAccessResult(item As Output.ResultCenterItem, worker As IRequestWorker, currentUser As String) As Boolean
        Dim users = AdministrationManager.GetUsers()
        Dim roles = AdministrationManager.GetRoles()
        Dim groups = AdministrationManager.GetGroups()
        If _accessEvaluator.HasAdministrationFullAccess(currentUser, users, roles) Then
            Return True
        End If
        Try
            Return _accessEvaluator.CanSeeRequest(worker.GetRequestDetails(item.RequestKey), currentUser, _accessEvaluator.GetUserGroupIds(currentUser, groups))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same decision as CanAccessResult, but exceptions are not caught here; HandleGetRequest
    ''' catches them and answers 404.
    ''' </summary>
    Private Function CanViewRequestForUser(details As RequestDetails, currentUser As String) As Boolean
        Dim users = AdministrationManager.GetUsers()
        Dim roles = AdministrationManager.GetRoles()
        If _accessEvaluator.HasAdministrationFullAccess(currentUser, users, roles) Then
            Return True
        End If

        Return _accessEvaluator.CanSeeRequest(details, currentUser, _accessEvaluator.GetUserGroupIds(currentUser, AdministrationManager.GetGroups()))
    End Function

    ''' <summary>
    ''' Every edit check in this router goes through this one call, passing groups, users and roles
    ''' to the evaluator.
    ''' </summary>
    Private Function CanEditRequestForUser(details As RequestDetails, currentUser As String) As Boolean
        Return _accessEvaluator.CanEditRequest(details, currentUser, AdministrationManager.GetGroups(), AdministrationManager.GetUsers(), AdministrationManager.GetRoles())
    End Function

    ''' <summary>
    ''' Splitting "/results/abc%201/download" on "/" gives "", "results", "abc%201", "download", so
    ''' index 2 is the identifier and is unescaped to "abc 1"; a path with fewer than three
    ''' segments, or a null path, returns an empty string, which callers reject with 400.
    ''' </summary>
    Private Shared Function ParseResultId(originalPath As String) As String
        Dim parts As String() = (If(originalPath, String.Empty)).Split("/"c)
        If parts.Length < 3 Then
            Return String.Empty
        End If
        Return Uri.UnescapeDataString(parts(2))
    End Function

    ''' <summary>
    ''' Serves both the update and the create paths; error statuses are set on ctx.Response and the
    ''' JSON body is returned for HandleRequestModification to write. For create, requestKey arrives
    ''' empty and the key comes from the payload.
    ''' </summary>
    Private Async Function HandleRequestUpdate(ctx As IOwinContext, originalPath As String, lowerPath As String, requestKey As String, worker As IRequestWorker) As Task(Of String)
        LogDebug("HandleRequestUpdate", "path=" & lowerPath & ", requestKey=" & requestKey)

        Dim jsonString As String = ""
        ' Rewinding a seekable body lets it be read from the start even if something earlier
        ' already consumed it.
        If ctx.Request.Body.CanSeek Then
            ctx.Request.Body.Position = 0
        End If
        Using reader As New StreamReader(ctx.Request.Body)
            jsonString = Await reader.ReadToEndAsync()
        End Using
        If ctx.Request.Body.CanSeek Then
            ctx.Request.Body.Position = 0
        End If

        ' A missing or whitespace-only body is rejected with 400 before any deserialization.
        If String.IsNullOrWhiteSpace(jsonString) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.error = "Empty request body"})
        End If

        Logger.Logger.Info("RequestRouter: received request body (" & CStr(jsonString.Length) & " chars)")

        ' Malformed JSON makes DeserializeObject throw, which HandleRequestModification turns into
        ' a 500; a body of literal null deserializes to Nothing and gets the 400 below.
        Dim postedRequest As RequestDetails = JsonConvert.DeserializeObject(Of RequestDetails)(jsonString)
        If postedRequest Is Nothing Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.error = "Invalid JSON payload"})
        End If

        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        ' On update the caller must be able to edit the stored request, and the payload's Owner is
        ' overwritten with the stored Owner, or with the stored UpdatedBy when the stored Owner is
        ' blank.
        If lowerPath.StartsWith("/requests/update") Then
            Dim existingRequest As RequestDetails = worker.GetRequestDetails(requestKey)
            If Not CanEditRequestForUser(existingRequest, currentUser) Then
                ctx.Response.StatusCode = 403
                Return JsonConvert.SerializeObject(New With {.error = "Access denied"})
            End If
            postedRequest.Owner = If(String.IsNullOrWhiteSpace(existingRequest.Owner), existingRequest.UpdatedBy, existingRequest.Owner)
        ElseIf lowerPath.StartsWith("/requests/create") Then
            If Not _accessEvaluator.HasMenuAccess(currentUser, "Requests", True, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
                ctx.Response.StatusCode = 403
                Return JsonConvert.SerializeObject(New With {.error = "Access denied"})
            End If
            postedRequest.Owner = currentUser
        End If
        ' UpdatedBy is taken from the header only when a user was supplied; otherwise the
        ' payload's value is kept.
        If Not String.IsNullOrWhiteSpace(currentUser) Then postedRequest.UpdatedBy = currentUser
        ' Group ids must be unique ignoring case, and blank ids are skipped; ids "Sales" and
        ' "sales" give 400, and the message names the second entry by its Name rather than its Id.
        If postedRequest.Sharing?.Groups IsNot Nothing Then
            Dim seenGroups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sharedGroup In postedRequest.Sharing.Groups
                If String.IsNullOrWhiteSpace(sharedGroup.Id) Then Continue For
                If Not seenGroups.Add(sharedGroup.Id) Then
                    ctx.Response.StatusCode = 400
                    Return JsonConvert.SerializeObject(New With {.error = "Duplicate group in sharing: " & sharedGroup.Name})
                End If
            Next
        End If
        ' The same uniqueness rule applies to shared usernames, compared ignoring case, with blank
        ' names skipped.
        If postedRequest.Sharing?.Users IsNot Nothing Then
            Dim seenUsers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each sharedUser In postedRequest.Sharing.Users
                If String.IsNullOrWhiteSpace(sharedUser.Username) Then Continue For
                If Not seenUsers.Add(sharedUser.Username) Then
                    ctx.Response.StatusCode = 400
                    Return JsonConvert.SerializeObject(New With {.error = "Duplicate user in sharing: " & sharedUser.Username})
                End If
            Next
        End If
        ' Only updates compare keys; the URL and payload keys must match ignoring case, so
        ' "/requests/update/abc" with payload key "ABC" passes.
        If lowerPath.StartsWith("/requests/update") AndAlso Not String.Equals(postedRequest.Key, requestKey, StringComparison.OrdinalIgnoreCase) Then
            ctx.Response.StatusCode = 400
            Return JsonConvert.SerializeObject(New With {.error = "Key mismatch between URL and payload", .urlKey = requestKey, .payloadKey = postedRequest.Key})
        End If

        ' Create reports and re-reads the payload's key, because no key exists in the URL; update
        ' uses the URL key, which the check above has tied to the payload key.
        Dim resultRequestKey As String = If(lowerPath.StartsWith("/requests/create"), postedRequest.Key, requestKey)

        ' The worker is paused for the whole write and read-back, and the Finally below restarts
        ' it even when the retry also throws.
        worker.Stop()
        Dim reviewStatus As String = String.Empty
        Dim actionText As String
        Try
            If lowerPath.StartsWith("/requests/update") Then
                ' A failed write is retried once after Settings.ReloadConfig; if the retry fails
                ' too, the exception leaves this method and HandleRequestModification answers 500
                ' with its message.
                Try
                    worker.UpdateRequest(postedRequest)
                Catch ex As Exception
                    Logger.Logger.Warn("HandleRequestUpdate: first update attempt failed, reloading config and retrying once.", ex)
                    Settings.ReloadConfig()
                    worker.UpdateRequest(postedRequest)
                End Try
                actionText = "updated"
            Else
                Try
                    worker.AddRequest(postedRequest)
                Catch ex As Exception
                    Logger.Logger.Warn("HandleRequestUpdate: first create attempt failed, reloading config and retrying once.", ex)
                    Settings.ReloadConfig()
                    worker.AddRequest(postedRequest)
                End Try
                actionText = "added"
            End If

            ' The stored request is read back so the response can report its review status; if it
            ' cannot be found, reviewStatus stays empty.
            Dim savedRequest As RequestDetails = worker.GetRequestDetails(resultRequestKey)
            If savedRequest IsNot Nothing Then
                reviewStatus = If(savedRequest.ReviewStatus, String.Empty)
            End If
        Finally
            worker.Start()
        End Try

        ' Success leaves the status code untouched, so HandleRequestModification passes on the
        ' status the context already holds.
        ctx.Response.ContentType = "application/json"
        Return JsonConvert.SerializeObject(New With {
            .success = True,
            .message = "Request " & actionText & " successfully",
            .key = resultRequestKey,
            .reviewStatus = reviewStatus
        })
    End Function

    ''' <summary>
    ''' Serves GET "/requests/{key}": "/requests/My%20Key" splits into "", "requests", "My%20Key",
    ''' and the third segment is unescaped to "My Key"; an empty third segment gives 400.
    ''' </summary>
    Private Async Function HandleGetRequest(ctx As IOwinContext, originalPath As String, method As String, worker As IRequestWorker) As Task
        LogDebug("HandleGetRequest", method & " " & originalPath)

        Dim parts As String() = originalPath.Split("/"c)
        If parts.Length >= 3 AndAlso Not String.IsNullOrEmpty(parts(2)) Then
            Dim requestKey As String = parts(2)
            requestKey = Uri.UnescapeDataString(requestKey)
            ctx.Response.ContentType = "application/json"
            Dim json As String = ""
            Dim statusCode As Integer = 200
            ' Any failure in the lookup, the access check or serialization, including a missing
            ' request, is logged and reported as 404 "Request not found"; an access denial writes
            ' 403 and exits inside the Try.
            Try
                Dim details As RequestDetails = worker.GetRequestDetails(requestKey)
                Dim currentUser As String = GetCurrentUserFromRequest(ctx)
                If Not CanViewRequestForUser(details, currentUser) Then
                    ctx.Response.StatusCode = 403
                    Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
                    Exit Function
                End If

                ' CanEdit is computed for this caller and set on the details object just before
                ' serialization, so the client learns whether its user may edit.
                details.CanEdit = CanEditRequestForUser(details, currentUser)
                json = JsonConvert.SerializeObject(details)
            Catch ex As Exception
                Logger.Logger.Error("HandleGetRequest failed for key: " & requestKey, ex)
                statusCode = 404
                json = JsonConvert.SerializeObject(New With {.error = "Request not found"})
            End Try
            ctx.Response.StatusCode = statusCode
            Await ctx.Response.WriteAsync(json)
        Else
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid request path"}))
        End If
    End Function

    ''' <summary>
    ''' Returns the latest execution results that the caller may see, each tagged with the title of
    ''' its request.
    ''' </summary>
    Private Async Function HandleGetRequestsStatus(ctx As IOwinContext, worker As IRequestWorker) As Task
        LogDebug("HandleGetRequestsStatus")

        ctx.Response.ContentType = "application/json"
        Dim json As String = ""
        Dim statusCode As Integer = 200
        Try
            Dim requestList As List(Of RequestListItem) = worker.GetRequestList()
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            ' With no user header the list is used unfiltered; with one, it is reduced to requests
            ' the user may see.
            If Not String.IsNullOrWhiteSpace(currentUser) Then
                requestList = FilterVisibleRequestsForUser(requestList, worker, currentUser)
            End If
            ' Visible keys go into a case-insensitive set so each execution row can be checked
            ' quickly and without regard to case.
            Dim visibleRequestKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each requestItem As RequestListItem In requestList
                If requestItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(requestItem.Key) Then
                    visibleRequestKeys.Add(requestItem.Key)
                End If
            Next

            ' The worker supplies the results as JSON text, parsed into one dictionary per row;
            ' text that parses to null becomes an empty list so the filter below still runs.
            Dim lastExecuted As List(Of Dictionary(Of String, Object)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(worker.GetLastExecutionResultsInfo())
            If lastExecuted Is Nothing Then
                lastExecuted = New List(Of Dictionary(Of String, Object))()
            End If

            ' A row is kept when its RequestKey is non-blank and either starts with "GENERIC_"
            ' (any case) or belongs to a visible request; with rows "GENERIC_X", "R1" and "R2" and
            ' visible keys {"r1"}, the first two are kept.
            Dim visibleRows As List(Of Dictionary(Of String, Object)) =
                lastExecuted.Where(Function(row)
                                       Dim requestKey As String = ""
                                       If row IsNot Nothing AndAlso row.ContainsKey("RequestKey") AndAlso row("RequestKey") IsNot Nothing Then
                                           requestKey = row("RequestKey").ToString()
                                       End If
                                       If String.IsNullOrWhiteSpace(requestKey) Then
                                           Return False
                                       End If
                                       If requestKey.StartsWith("GENERIC_", StringComparison.OrdinalIgnoreCase) Then
                                           Return True
                                       End If
                                       Return visibleRequestKeys.Contains(requestKey)
                                   End Function).ToList()

            ' The dictionaries are updated in place with a RequestTitle before serialization; rows
            ' with no matching list item, such as "GENERIC_" rows, get no title.
            For Each executionResult As Dictionary(Of String, Object) In visibleRows
                Dim requestKey As String = If(executionResult IsNot Nothing AndAlso executionResult.ContainsKey("RequestKey") AndAlso executionResult("RequestKey") IsNot Nothing, executionResult("RequestKey").ToString(), String.Empty)
                Dim visibleRequest As RequestListItem = requestList.FirstOrDefault(Function(item) item IsNot Nothing AndAlso String.Equals(item.Key, requestKey, StringComparison.OrdinalIgnoreCase))
                If visibleRequest IsNot Nothing Then
                    executionResult("RequestTitle") = visibleRequest.Title
                End If
            Next

            json = JsonConvert.SerializeObject(visibleRows)
        Catch ex As Exception
            Logger.Logger.Error("HandleGetRequestsStatus failed", ex)
            statusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = "Failed to retrieve request status"})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Checks run in order: "RequestStatus" menu access, body parsing, id normalization, the
    ''' batch-size limit, visibility of every id, then deletion.
    ''' </summary>
    Private Async Function HandleDeleteRequestsStatus(ctx As IOwinContext, worker As IRequestWorker) As Task
        ctx.Response.ContentType = "application/json"
        Dim json As String = String.Empty
        Try
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            Dim users As List(Of UserData) = AdministrationManager.GetUsers()
            Dim roles As List(Of RoleData) = AdministrationManager.GetRoles()
            If Not _accessEvaluator.HasMenuAccess(currentUser, "RequestStatus", True, users, roles) Then
                ctx.Response.StatusCode = 403
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
                Exit Function
            End If

            Dim jsonString As String
            Using reader As New StreamReader(ctx.Request.Body)
                jsonString = Await reader.ReadToEndAsync()
            End Using

            ' A body that deserializes to Nothing, or that has no ExecutionIds, becomes an empty
            ' list and fails the count check with 400.
            Dim requestPayload As ExecutionResultsDeleteRequest = JsonConvert.DeserializeObject(Of ExecutionResultsDeleteRequest)(If(jsonString, String.Empty))
            Dim executionIds As List(Of String) = If(requestPayload?.ExecutionIds, New List(Of String)())
            ' Ids are trimmed, blanks dropped and duplicates removed ignoring case, so [" a1",
            ' "A1", ""] becomes ["a1"] and counts as one.
            executionIds = executionIds _
                .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                .Select(Function(value) value.Trim()) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()

            ' The batch limit comes from OperationalSettings under
            ' "DataRequests"/"MaximumBatchDeleteCount" with the arguments 1000, 1 and 10000; a
            ' request must name at least one id and no more than this limit.
            Dim maximumBatchDeleteCount As Integer = OperationalSettings.GetInteger("DataRequests", "MaximumBatchDeleteCount", 1000, 1, 10000)
            If executionIds.Count = 0 OrElse executionIds.Count > maximumBatchDeleteCount Then
                ctx.Response.StatusCode = 400
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Select between 1 and " & maximumBatchDeleteCount.ToString() & " execution results"}))
                Exit Function
            End If

            ' Unlike the list endpoints, filtering here is applied whether or not a user was
            ' supplied.
            Dim visibleRequests As List(Of RequestListItem) = FilterVisibleRequestsForUser(worker.GetRequestList(), worker, currentUser)
            Dim visibleRequestKeys As HashSet(Of String) = New HashSet(Of String)(
                visibleRequests _
                    .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key)) _
                    .Select(Function(item) item.Key),
                StringComparer.OrdinalIgnoreCase)
            Dim lastExecuted As List(Of Dictionary(Of String, Object)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(worker.GetLastExecutionResultsInfo())
            Dim visibleExecutionIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Convert.ToString turns a missing or null value into an empty string; rows without an
            ' ExecutionId are skipped, and a row with an empty RequestKey can never match because
            ' blank keys were kept out of the set.
            For Each row As Dictionary(Of String, Object) In If(lastExecuted, New List(Of Dictionary(Of String, Object))())
                If row Is Nothing Then Continue For
                Dim executionId As String = If(row.ContainsKey("ExecutionId"), Convert.ToString(row("ExecutionId")), String.Empty)
                Dim requestKey As String = If(row.ContainsKey("RequestKey"), Convert.ToString(row("RequestKey")), String.Empty)
                If String.IsNullOrWhiteSpace(executionId) Then Continue For

                If requestKey.StartsWith("GENERIC_", StringComparison.OrdinalIgnoreCase) OrElse visibleRequestKeys.Contains(requestKey) Then
                    visibleExecutionIds.Add(executionId)
                End If
            Next

            ' Deletion is all or nothing: if even one requested id is not visible to the caller,
            ' the whole batch is refused with 403 and nothing is removed.
            If executionIds.Any(Function(executionId) Not visibleExecutionIds.Contains(executionId)) Then
                ctx.Response.StatusCode = 403
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
                Exit Function
            End If

            ' The count comes from the worker and may be smaller than the number of ids sent.
            Dim deletedCount As Integer = worker.DeleteExecutionResults(executionIds)
            json = JsonConvert.SerializeObject(New With {
                .success = True,
                .deleted = deletedCount
            })
        Catch ex As ArgumentException
            ctx.Response.StatusCode = 401
            json = JsonConvert.SerializeObject(New With {.error = "Current user is required"})
        Catch ex As Exception
            Logger.Logger.Error("HandleDeleteRequestsStatus failed", ex)
            ctx.Response.StatusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = "Failed to delete execution results"})
        End Try
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' The caller needs menu access to either "Requests" or "AdminConnections" with the true flag;
    ''' both are checked against the same user and role lists.
    ''' </summary>
    Private Async Function HandleConnectionTest(ctx As IOwinContext, worker As IRequestWorker) As Task
        LogDebug("HandleConnectionTest")

        ctx.Response.ContentType = "application/json"
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        Dim users As List(Of UserData) = AdministrationManager.GetUsers()
        Dim roles As List(Of RoleData) = AdministrationManager.GetRoles()
        If Not _accessEvaluator.HasMenuAccess(currentUser, "Requests", True, users, roles) AndAlso Not _accessEvaluator.HasMenuAccess(currentUser, "AdminConnections", True, users, roles) Then
            ctx.Response.StatusCode = 403
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
            Exit Function
        End If
        Dim json As String = ""
        Dim statusCode As Integer = 200
        Try
            Dim jsonString As String = ""
            If ctx.Request.Body.CanSeek Then
                ctx.Request.Body.Position = 0
            End If
            Using reader As New StreamReader(ctx.Request.Body)
                jsonString = Await reader.ReadToEndAsync()
            End Using

            If String.IsNullOrWhiteSpace(jsonString) Then
                statusCode = 400
                json = JsonConvert.SerializeObject(New With {.success = False, .error = "Empty request body"})
            Else
                ' The payload must deserialize and carry both a non-blank ConnectionString and a
                ' non-blank Provider; otherwise the answer is 400.
                Dim testRequest As ConnectionTestRequest = JsonConvert.DeserializeObject(Of ConnectionTestRequest)(jsonString)
                If testRequest Is Nothing OrElse String.IsNullOrWhiteSpace(testRequest.ConnectionString) OrElse String.IsNullOrWhiteSpace(testRequest.Provider) Then
                    statusCode = 400
                    json = JsonConvert.SerializeObject(New With {.success = False, .error = "Invalid JSON payload"})
                Else
                    ' A failed test answers 400 with the worker's error message, while an
                    ' exception answers 500 with the full message chain built by
                    ' GetExceptionDetails.
                    Dim testResult As ConnectionTestResult = worker.TestConnection(testRequest)
                    If testResult.IsSuccess Then
                        json = JsonConvert.SerializeObject(New With {.message = "success", .success = True})
                    Else
                        statusCode = 400
                        json = JsonConvert.SerializeObject(New With {.error = testResult.ErrorMessage, .success = False})
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.Logger.Error("HandleConnectionTest failed", ex)
            statusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = GetExceptionDetails(ex), .success = False})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Runs a request definition from the body without saving it; only callers for whom
    ''' DataRequest.HasSelfApproveAccess returns true may do so.
    ''' </summary>
    Private Async Function HandleRequestTest(ctx As IOwinContext, worker As IRequestWorker) As Task
        LogDebug("HandleRequestTest")

        ctx.Response.ContentType = "application/json"
        Dim json As String = ""
        Dim statusCode As Integer = 200
        Try
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            If Not DataRequest.HasSelfApproveAccess(currentUser) Then
                ctx.Response.StatusCode = 403
                ' The error value is returned to the client exactly as written.
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "request_editor.test_self_approval_required"}))
                Exit Function
            End If

            Dim jsonString As String = ""
            If ctx.Request.Body.CanSeek Then
                ctx.Request.Body.Position = 0
            End If
            Using reader As New StreamReader(ctx.Request.Body)
                jsonString = Await reader.ReadToEndAsync()
            End Using

            If String.IsNullOrWhiteSpace(jsonString) Then
                statusCode = 400
                json = JsonConvert.SerializeObject(New With {.error = "Empty request body"})
            Else
                Dim details As RequestDetails = JsonConvert.DeserializeObject(Of RequestDetails)(jsonString)
                If details Is Nothing Then
                    statusCode = 400
                    json = JsonConvert.SerializeObject(New With {.error = "Invalid JSON payload"})
                Else
                    If Not String.IsNullOrWhiteSpace(currentUser) Then
                        details.UpdatedBy = currentUser
                    End If
                    ' The worker's result string is written verbatim as the 200 response body,
                    ' without being wrapped again.
                    json = worker.TestRequest(details)
                End If
            End If
        Catch ex As Exception
            Logger.Logger.Error("HandleRequestTest failed", ex)
            statusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = GetExceptionDetails(ex), .success = False})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Requires read access to the "LogInfo" menu (false flag); the part of the path after
    ''' "/logfile/get/" is not used.
    ''' </summary>
    Private Async Function HandleGetLogFile(ctx As IOwinContext, worker As IRequestWorker) As Task
        LogDebug("HandleGetLogFile")

        ctx.Response.ContentType = "application/json"
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        If Not _accessEvaluator.HasMenuAccess(currentUser, "LogInfo", False, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
            ctx.Response.StatusCode = 403
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
            Exit Function
        End If

        ' The worker is asked for log content with the argument 100, and the list it returns is
        ' written as a JSON array.
        Dim logContent As List(Of String) = worker.getLogContent(100)
        Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(logContent))
    End Function

    ''' <summary>
    ''' Serves PUT "/requests/share/{key}": the key is the fourth segment, so
    ''' "/requests/share/R%201" gives "R 1".
    ''' </summary>
    Private Async Function HandleSharingUpdate(ctx As IOwinContext, originalPath As String, lowerPath As String, worker As IRequestWorker) As Task
        LogDebug("HandleSharingUpdate", lowerPath)

        ctx.Response.ContentType = "application/json"
        Dim statusCode As Integer = 200
        Dim responseJson As String = ""

        Dim parts As String() = originalPath.Split("/"c)
        If parts.Length < 4 OrElse String.IsNullOrWhiteSpace(parts(3)) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid request key"}))
            Exit Function
        End If

        Dim requestKey As String = Uri.UnescapeDataString(parts(3))

        Try
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            Dim existingRequest As RequestDetails = worker.GetRequestDetails(requestKey)
            ' The edit check runs against the stored request before the body is read, so an
            ' unauthorized caller never has its payload parsed.
            If Not CanEditRequestForUser(existingRequest, currentUser) Then
                ctx.Response.StatusCode = 403
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
                Exit Function
            End If

            Dim jsonString As String = ""
            If ctx.Request.Body.CanSeek Then
                ctx.Request.Body.Position = 0
            End If
            Using reader As New StreamReader(ctx.Request.Body)
                jsonString = Await reader.ReadToEndAsync()
            End Using

            If String.IsNullOrWhiteSpace(jsonString) Then
                ctx.Response.StatusCode = 400
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Empty request body"}))
                Exit Function
            End If

            ' The payload must deserialize and carry a non-blank Key, which must then match the
            ' URL key ignoring case.
            Dim requestBody As SharingUpdateRequest = JsonConvert.DeserializeObject(Of SharingUpdateRequest)(jsonString)
            If requestBody Is Nothing OrElse String.IsNullOrWhiteSpace(requestBody.Key) Then
                ctx.Response.StatusCode = 400
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid sharing update payload"}))
                Exit Function
            End If
            If Not String.Equals(requestBody.Key, requestKey, StringComparison.OrdinalIgnoreCase) Then
                ctx.Response.StatusCode = 400
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Key mismatch between URL and payload"}))
                Exit Function
            End If

            ' A missing Sharing object is replaced by an empty SharingInfo before validation and
            ' saving.
            If requestBody.Sharing Is Nothing Then
                requestBody.Sharing = New SharingInfo()
            End If

            ' Shared groups must be groups the caller belongs to, and shared users must be
            ' enabled; disabled users are dropped from the candidate list here.
            Dim currentUserGroups As List(Of GroupData) = AdministrationManager.GetGroupsForUser(currentUser)
            Dim users As List(Of UserData) = AdministrationManager.GetUsers()
            Dim activeUsers As List(Of UserData) = users.Where(Function(user) user IsNot Nothing AndAlso Not user.Disabled).ToList()

            For Each sharedGroup In requestBody.Sharing.Groups
                If sharedGroup Is Nothing OrElse String.IsNullOrWhiteSpace(sharedGroup.Id) OrElse Not currentUserGroups.Any(Function(group) group IsNot Nothing AndAlso String.Equals(group.Id, sharedGroup.Id, StringComparison.OrdinalIgnoreCase)) Then
                    ctx.Response.StatusCode = 400
                    Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "A selected group is unavailable"}))
                    Exit Function
                End If
            Next

            For Each sharedUser In requestBody.Sharing.Users
                ' Each user must match an active user by the evaluator's username comparison, and
                ' its access level, defaulting to "R" when missing, is trimmed and upper-cased
                ' before being checked against the allowed codes; " rw " becomes "RW" and passes,
                ' while "X" fails.
                If sharedUser Is Nothing OrElse String.IsNullOrWhiteSpace(sharedUser.Username) OrElse Not activeUsers.Any(Function(user) _accessEvaluator.UsernamesMatch(user.Username, sharedUser.Username)) OrElse Not {"R", "F", "RW", "W", "U", "UPDATE"}.Contains((If(sharedUser.Access, "R")).Trim().ToUpperInvariant()) Then
                    ctx.Response.StatusCode = 400
                    Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "A selected user or access level is invalid"}))
                    Exit Function
                End If
            Next

            ' Duplicates are checked only after every entry has passed the membership and access
            ' checks, using the same case-insensitive rules as HandleRequestUpdate.
            If requestBody.Sharing IsNot Nothing AndAlso requestBody.Sharing.Groups IsNot Nothing Then
                Dim seenGroups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each sharedGroup In requestBody.Sharing.Groups
                    If String.IsNullOrWhiteSpace(sharedGroup.Id) Then Continue For
                    If Not seenGroups.Add(sharedGroup.Id) Then
                        ctx.Response.StatusCode = 400
                        Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Duplicate group in sharing: " & sharedGroup.Name}))
                        Exit Function
                    End If
                Next
            End If
            If requestBody.Sharing IsNot Nothing AndAlso requestBody.Sharing.Users IsNot Nothing Then
                Dim seenUsers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each sharedUser In requestBody.Sharing.Users
                    If String.IsNullOrWhiteSpace(sharedUser.Username) Then Continue For
                    If Not seenUsers.Add(sharedUser.Username) Then
                        ctx.Response.StatusCode = 400
                        Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Duplicate user in sharing: " & sharedUser.Username}))
                        Exit Function
                    End If
                Next
            End If

            ' The sharing is saved under the URL key; this path does not stop or restart the
            ' worker.
            worker.UpdateSharing(requestKey, requestBody.Sharing)

            ctx.Response.StatusCode = 200
            responseJson = JsonConvert.SerializeObject(New With {
                .success = True,
                .message = "Sharing updated successfully",
                .key = requestKey
            })
            statusCode = 200
        Catch ex As Exception
            Logger.Logger.Error("HandleSharingUpdate failed", ex)
            statusCode = 500
            responseJson = JsonConvert.SerializeObject(New With {.error = "Sharing update failed: " & ex.Message})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(responseJson)
    End Function

    ''' <summary>
    ''' Serves POST "/requests/review/{key}"; approval permission is checked before the body is
    ''' read.
    ''' </summary>
    Private Async Function HandleReviewDecisionUpdate(ctx As IOwinContext, originalPath As String, worker As IRequestWorker) As Task
        LogDebug("HandleReviewDecisionUpdate", originalPath)

        ctx.Response.ContentType = "application/json"
        Dim parts As String() = originalPath.Split("/"c)

        If parts.Length < 4 OrElse String.IsNullOrWhiteSpace(parts(3)) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid request key"}))
            Exit Function
        End If

        Dim requestKey As String = Uri.UnescapeDataString(parts(3))
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        If Not _accessEvaluator.HasApproveRequestAccess(currentUser, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
            ctx.Response.StatusCode = 403
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
            Exit Function
        End If

        Dim jsonString As String = String.Empty
        If ctx.Request.Body.CanSeek Then
            ctx.Request.Body.Position = 0
        End If
        Using reader As New StreamReader(ctx.Request.Body)
            jsonString = Await reader.ReadToEndAsync()
        End Using
        If ctx.Request.Body.CanSeek Then
            ctx.Request.Body.Position = 0
        End If

        ' Parse errors are swallowed here, so malformed JSON yields a 400 instead of an exception.
        Dim payload As ReviewDecisionRequest = Nothing
        Try
            payload = JsonConvert.DeserializeObject(Of ReviewDecisionRequest)(If(jsonString, ""))
        Catch
        End Try

        If payload Is Nothing OrElse String.IsNullOrWhiteSpace(payload.Action) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid review decision payload"}))
            Exit Function
        End If
        ' A review decision must include a non-blank comment.
        If String.IsNullOrWhiteSpace(payload.Comment) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Comment is required"}))
            Exit Function
        End If

        ' The action is trimmed and lower-cased, so "Approve " maps to "approve" and then to
        ' APPROVED; any value other than approve or reject gives 400.
        Dim action As String = payload.Action.Trim().ToLowerInvariant()
        Dim status As String = Nothing
        ' The comment is cut only for the log preview: a 250-character comment logs its first 200
        ' characters plus "...", while the full comment is stored and sent to the notification.
        Dim commentTruncated As String = If(payload.Comment, "")
        If commentTruncated.Length > 200 Then commentTruncated = commentTruncated.Substring(0, 200) & "..."

        LogDebug("HandleReviewDecisionUpdate", "requestKey=" & requestKey & ", action=" & action & ", commentLength=" & payload.Comment.Trim().Length & ", commentPreview=[" & commentTruncated & "]")

        Select Case action
            Case "approve"
                status = "APPROVED"
            Case "reject"
                status = "REJECTED"
            Case Else
                ctx.Response.StatusCode = 400
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Unsupported action"}))
                Exit Function
        End Select

        Dim details As RequestDetails = Nothing
        Dim statusCode As Integer = 200
        Dim responseJson As String = ""

        ' The details are read before the status change and passed to the notification service.
        ' Because the update runs first, an exception from the notification still returns 500 even
        ' though the new status has already been stored.
        Try
            details = worker.GetRequestDetails(requestKey)
            worker.UpdateRequestReviewStatus(requestKey, status, currentUser, payload.Comment)

            LogDebug("HandleReviewDecisionUpdate", "review status updated, invoking notification")
            _reviewNotificationService.NotifyUsersWithUpdateAccess(details, status, payload.Comment, currentUser, payload.Language)

            statusCode = 200
            responseJson = JsonConvert.SerializeObject(New With {
                .success = True,
                .key = requestKey,
                .reviewStatus = status
            })
        Catch ex As Exception
            Logger.Logger.Error("HandleReviewDecisionUpdate failed for key: " & requestKey, ex)
            statusCode = 500
            responseJson = JsonConvert.SerializeObject(New With {.error = "Failed to update review status"})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(responseJson)
    End Function

    ''' <summary>
    ''' Serves GET "/requests/history/{key}", with the key in the fourth segment. A key the caller
    ''' cannot see answers 404 with an empty array, so the client still receives JSON.
    ''' </summary>
    Private Async Function HandleGetRequestHistory(ctx As IOwinContext, originalPath As String, worker As IRequestWorker) As Task
        LogDebug("HandleGetRequestHistory", originalPath)

        ctx.Response.ContentType = "application/json"
        Dim parts As String() = originalPath.Split("/"c)

        If parts.Length < 4 OrElse String.IsNullOrWhiteSpace(parts(3)) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid request key"}))
            Exit Function
        End If

        Dim requestKey As String = Uri.UnescapeDataString(parts(3))
        Dim statusCode As Integer = 200
        Dim json As String = "[]"

        ' With no user header the full request list decides visibility; with one, only the
        ' requests that user may see count.
        Try
            Dim visibleRequests As List(Of RequestListItem) = worker.GetRequestList()
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            If Not String.IsNullOrWhiteSpace(currentUser) Then
                visibleRequests = FilterVisibleRequestsForUser(visibleRequests, worker, currentUser)
            End If

            ' Request keys are compared ignoring case, and a null key is treated as an empty
            ' string so it never matches.
            Dim isVisibleToUser As Boolean = visibleRequests.Any(Function(item) item IsNot Nothing AndAlso String.Equals(If(item.Key, ""), requestKey, StringComparison.OrdinalIgnoreCase))
            If Not isVisibleToUser Then
                statusCode = 404
                json = "[]"
            Else
                json = JsonConvert.SerializeObject(worker.GetRequestHistory(requestKey))
            End If
        Catch ex As Exception
            Logger.Logger.Error("HandleGetRequestHistory failed for key: " & requestKey, ex)
            statusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = "Failed to retrieve request history"})
        End Try

        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Lists stored results for a named user; without the header the answer is 401.
    ''' </summary>
    Private Async Function HandleGetResults(ctx As IOwinContext, worker As IRequestWorker) As Task
        ctx.Response.ContentType = "application/json"
        Dim json As String = ""
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        If String.IsNullOrWhiteSpace(currentUser) Then
            ctx.Response.StatusCode = 401
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Current user is required"}))
            Exit Function
        End If

        Try
            Dim users As List(Of UserData) = AdministrationManager.GetUsers()
            Dim roles As List(Of RoleData) = AdministrationManager.GetRoles()
            Dim groups As List(Of GroupData) = AdministrationManager.GetGroups()
            ' Full administrators see every result; everyone else sees only results whose
            ' RequestKey belongs to a request visible to them.
            Dim canSeeAllResults As Boolean = _accessEvaluator.HasAdministrationFullAccess(currentUser, users, roles)
            Dim allowedRequestKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Not canSeeAllResults Then
                For Each item As RequestListItem In FilterVisibleRequestsForUser(worker.GetRequestList(), worker, currentUser)
                    If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Key) Then
                        allowedRequestKeys.Add(item.Key)
                    End If
                Next
            End If

            ' Missing query values become empty strings, and empty values disable their filter.
            Dim requestKey As String = If(ctx.Request.Query("requestKey"), String.Empty).Trim()
            Dim search As String = If(ctx.Request.Query("search"), String.Empty).Trim()
            ' A requestKey filter must match exactly, ignoring case, while search matches any
            ' substring of the key, title or file name; "sales" matches file "Q1_Sales.csv".
            ' CanDelete is true only for full administrators while the version has not expired,
            ' the same conditions HandleDeleteResult enforces.
            Dim visibleResults = Output.ResultCenterService.List() _
                .Where(Function(item)
                           If item Is Nothing Then Return False
                           If Not canSeeAllResults AndAlso Not allowedRequestKeys.Contains(item.RequestKey) Then Return False
                           If requestKey.Length > 0 AndAlso Not String.Equals(item.RequestKey, requestKey, StringComparison.OrdinalIgnoreCase) Then Return False
                           If search.Length > 0 Then
                               Dim inKey = (If(item.RequestKey, String.Empty).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0)
                               Dim inTitle = (If(item.RequestTitle, String.Empty).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0)
                               Dim inFile = (If(item.FileName, String.Empty).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0)
                               If Not (inKey OrElse inTitle OrElse inFile) Then Return False
                           End If
                           Return True
                       End Function) _
                .Select(Function(item) New With {
                    item.Id,
                    item.RequestKey,
                    item.RequestTitle,
                    item.CreatedUtc,
                    item.RowCount,
                    item.Format,
                    item.FileName,
                    item.ContentType,
                    item.SizeBytes,
                    .CanDelete = canSeeAllResults AndAlso Not AdministrationManager.IsVersionExpired()
                }) _
                .ToList()
            json = JsonConvert.SerializeObject(visibleResults)
        Catch ex As Exception
            Logger.Logger.Error("HandleGetResults failed", ex)
            ctx.Response.StatusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = "Failed to retrieve results"})
        End Try
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Checks run in order: a result id in the path (400), a user header (401), the result's
    ''' existence and the caller's access, then the content; a result the caller may not see answers
    ''' 404, the same as a missing one.
    ''' </summary>
    Private Async Function HandleDownloadResult(ctx As IOwinContext, originalPath As String, worker As IRequestWorker) As Task
        Dim resultId As String = ParseResultId(originalPath)
        If String.IsNullOrWhiteSpace(resultId) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync("Invalid result identifier")
            Exit Function
        End If

        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        If String.IsNullOrWhiteSpace(currentUser) Then
            ctx.Response.StatusCode = 401
            Await ctx.Response.WriteAsync("Current user is required")
            Exit Function
        End If

        Dim resultContent As Output.ResultCenterDownload = Nothing
        Dim errorMessage As String = Nothing
        ' An ArgumentException during lookup or download is reported as an invalid identifier with
        ' 400; any other exception is logged and answered with 500.
        Try
            Dim resultItem As Output.ResultCenterItem = Output.ResultCenterService.GetItem(resultId)
            If resultItem Is Nothing OrElse Not CanAccessResult(resultItem, worker, currentUser) Then
                ctx.Response.StatusCode = 404
                Await ctx.Response.WriteAsync("Result not found")
                Exit Function
            End If

            resultContent = Output.ResultCenterService.Download(resultId)
            If resultContent Is Nothing Then
                ctx.Response.StatusCode = 404
                Await ctx.Response.WriteAsync("Result not found")
                Exit Function
            End If
        Catch ex As ArgumentException
            ctx.Response.StatusCode = 400
            errorMessage = "Invalid result identifier"
        Catch ex As Exception
            Logger.Logger.Error("HandleDownloadResult failed for result " & resultId, ex)
            ctx.Response.StatusCode = 500
            errorMessage = "Failed to download result"
        End Try

        ' Errors caught above were only recorded; their message is written here, and the file
        ' headers below are skipped.
        If errorMessage IsNot Nothing Then
            Await ctx.Response.WriteAsync(errorMessage)
            Exit Function
        End If

        ' The content type falls back to application/octet-stream. Path.GetFileName keeps only the
        ' file-name part, so "exports/report.csv" is sent as "report.csv", and double quotes are
        ' removed so the quoted header value stays intact.
        ctx.Response.ContentType = If(resultContent.Item.ContentType, "application/octet-stream")
        ctx.Response.Headers("Content-Disposition") = "attachment; filename=""" & Path.GetFileName(resultContent.Item.FileName).Replace("""", String.Empty) & """"
        ' Content-Length is set from the byte array before the whole array is written in one call.
        ctx.Response.ContentLength = resultContent.Content.Length
        Await ctx.Response.Body.WriteAsync(resultContent.Content, 0, resultContent.Content.Length)
    End Function

    ''' <summary>
    ''' Checks run in order: a result id (400), a user (401), an expired version (403
    ''' VERSION_EXPIRED), then full administration access (403); only then is the result deleted.
    ''' </summary>
    Private Async Function HandleDeleteResult(ctx As IOwinContext, originalPath As String, worker As IRequestWorker) As Task
        ctx.Response.ContentType = "application/json"
        Dim resultId As String = ParseResultId(originalPath)
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        If String.IsNullOrWhiteSpace(resultId) Then
            ctx.Response.StatusCode = 400
            Await ctx.Response.WriteAsync("{""error"":""Invalid result identifier""}")
            Exit Function
        End If

        If String.IsNullOrWhiteSpace(currentUser) Then
            ctx.Response.StatusCode = 401
            Await ctx.Response.WriteAsync("{""error"":""Current user is required""}")
            Exit Function
        End If

        If AdministrationManager.IsVersionExpired() Then
            ctx.Response.StatusCode = 403
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {
                .error = "VERSION_EXPIRED",
                .message = "Application version is expired",
                .version = AdministrationManager.GetVersionStatus()
            }))
            Exit Function
        End If

        Dim json As String
        Try
            If Not _accessEvaluator.HasAdministrationFullAccess(currentUser, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
                ctx.Response.StatusCode = 403
                Await ctx.Response.WriteAsync("{""error"":""Administrator access is required""}")
                Exit Function
            End If

            ' When nothing was deleted the status is 404, and the body still reports success
            ' false.
            Dim deleted As Boolean = Output.ResultCenterService.Delete(resultId)
            If Not deleted Then
                ctx.Response.StatusCode = 404
            End If
            json = JsonConvert.SerializeObject(New With {.success = deleted})
        Catch ex As ArgumentException
            ctx.Response.StatusCode = 400
            json = "{""error"":""Invalid result identifier""}"
        Catch ex As Exception
            Logger.Logger.Error("HandleDeleteResult failed for result " & resultId, ex)
            ctx.Response.StatusCode = 500
            json = "{""error"":""Failed to delete result""}"
        End Try
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Entry point for every request. Gates run in this order: portal authentication when a license
    ''' is configured, the data-provider configuration check, user authorization, and the
    ''' version-expiry block for writes; only then do the prefix handlers and worker routes run.
    ''' </summary>
    Public Async Function Route(ctx As IOwinContext, worker As IRequestWorker) As Task
        Dim originalPath As String = ctx.Request.Path.Value
        Dim lowerPath As String = originalPath.ToLowerInvariant()
        Dim method As String = ctx.Request.Method
        LogDebug("Route", method & " " & lowerPath)
        Logger.Logger.Info("RequestRouter: " & method & " " & lowerPath)

        ' These flags need an exact lower-cased path and an exact upper-case method; they exempt
        ' version status and license activation from later gates and let the access-status request
        ' get its own answer.
        Dim isVersionStatusRequest As Boolean = (lowerPath = "/administration/version/status") AndAlso (method = "GET")
        Dim isAccessStatusRequest As Boolean = (lowerPath = "/administration/access/status") AndAlso (method = "GET")
        Dim isLicenseActivationRequest As Boolean = (lowerPath = "/administration/license") AndAlso (method = "POST")
        Dim hasLicense As Boolean = Administration.LicenseAdministrationService.IsConfigured()

        ' With a license configured, a request that PortalRequestAuthenticator rejects is refused
        ' with 403 before anything else runs, including the status endpoints.
        If hasLicense AndAlso Not PortalRequestAuthenticator.IsValid(ctx) Then
            ctx.Response.StatusCode = 403
            ctx.Response.ContentType = "application/json"
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "UNTRUSTED_PORTAL_REQUEST"}))
            Exit Function
        End If

        Dim providerConfigurationError As String = DataProviderFactory.GetConfigurationError()
        ' A provider configuration error blocks every route with 503 except version status and
        ' license activation, and the response carries the error code, the message and the version
        ' status.
        If Not isVersionStatusRequest AndAlso Not isLicenseActivationRequest AndAlso Not String.IsNullOrWhiteSpace(providerConfigurationError) Then
            ctx.Response.StatusCode = 503
            ctx.Response.ContentType = "application/json"
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {
                .error = DataProviderFactory.GetConfigurationErrorCode(),
                .message = providerConfigurationError,
                .version = AdministrationManager.GetVersionStatus()
            }))
            Exit Function
        End If

        ' This block runs for the access-status request, and for every request once a license is
        ' configured. Without a license, "authorized" only means a non-blank X-Current-User
        ' header.
        If isAccessStatusRequest OrElse hasLicense Then
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            Dim actualWindowsUser As String = ctx.Request.Headers("X-Actual-User")
            Dim users = If(hasLicense, AdministrationManager.GetUsers(), Nothing)
            ' With a license, the header user must be a registered user; if an X-Actual-User
            ' header is also present it replaces the result, so current "alice" registered with
            ' actual "bob" unregistered is unauthorized.
            Dim isAuthorized As Boolean = Not String.IsNullOrWhiteSpace(currentUser) AndAlso (Not hasLicense OrElse _accessEvaluator.IsRegisteredUser(currentUser, users))
            If isAuthorized AndAlso hasLicense AndAlso Not String.IsNullOrWhiteSpace(actualWindowsUser) Then
                isAuthorized = _accessEvaluator.IsRegisteredUser(actualWindowsUser, users)
            End If
            ctx.Response.ContentType = "application/json"
            ' The access-status request always answers with both flags and never reaches the 403
            ' below.
            If isAccessStatusRequest Then
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.authorized = isAuthorized, .licenseConfigured = hasLicense}))
                Exit Function
            End If

            If Not isAuthorized Then
                ctx.Response.StatusCode = 403
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {
                    .error = "USER_NOT_AUTHORIZED",
                    .message = "The Windows user is not an active RequestManager user."
                }))
                Exit Function
            End If
        End If

        ' An expired version blocks every non-GET method except license activation; GET requests
        ' keep working.
        If method <> "GET" AndAlso Not isLicenseActivationRequest AndAlso AdministrationManager.IsVersionExpired() Then
            ctx.Response.StatusCode = 403
            ctx.Response.ContentType = "application/json"
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {
                .error = "VERSION_EXPIRED",
                .message = "Application version is expired",
                .version = AdministrationManager.GetVersionStatus()
            }))
            Exit Function
        End If

        ' The first handler that accepts the path and method handles the request, and the worker
        ' routes are skipped.
        For Each handler In handlers
            If handler.CanHandle(lowerPath, method) Then
                Await handler.Handle(ctx)
                Return
            End If
        Next
        Await RouteWorkerRequests(ctx, originalPath, lowerPath, method, worker)
    End Function

    ''' <summary>
    ''' Select Case True takes the first case that evaluates true, so order matters.
    ''' "/requests/status" and the share, review and history prefixes must stay above the GET
    ''' "/requests/" catch-all, and the download case above the "/results/" DELETE case.
    ''' </summary>
    Private Async Function RouteWorkerRequests(ctx As IOwinContext, originalPath As String, lowerPath As String, method As String, worker As IRequestWorker) As Task
        LogDebug("RouteWorkerRequests", method & " " & lowerPath)

        Select Case True
            ' This case and the "/requests" case below match regardless of HTTP method.
            Case lowerPath = "/controller/status"
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(worker.GetStatusDetails()))
            Case lowerPath = "/controller/action" AndAlso method = "POST"
                Await HandleControllerAction(ctx, worker)
            Case lowerPath = "/requests"
                Await HandleGetRequests(ctx, worker)
            Case lowerPath = "/requests/status" AndAlso method = "GET"
                Await HandleGetRequestsStatus(ctx, worker)
            Case lowerPath = "/requests/status" AndAlso method = "DELETE"
                Await HandleDeleteRequestsStatus(ctx, worker)
            ' Any method other than GET on these three prefixes goes to HandleRequestModification,
            ' which then chooses between update/create and delete.
            Case (lowerPath.StartsWith("/requests/update") OrElse lowerPath.StartsWith("/requests/create") OrElse lowerPath.StartsWith("/requests/delete")) AndAlso method <> "GET"
                Await HandleRequestModification(ctx, originalPath, lowerPath, method, worker)
            Case lowerPath.StartsWith("/requests/share/") AndAlso method = "PUT"
                Await HandleSharingUpdate(ctx, originalPath, lowerPath, worker)
            Case lowerPath.StartsWith("/requests/review/") AndAlso method = "POST"
                Await HandleReviewDecisionUpdate(ctx, originalPath, worker)
            Case lowerPath.StartsWith("/requests/history/") AndAlso method = "GET"
                Await HandleGetRequestHistory(ctx, originalPath, worker)
            Case lowerPath = "/results" AndAlso method = "GET"
                Await HandleGetResults(ctx, worker)
            Case lowerPath.StartsWith("/results/") AndAlso lowerPath.EndsWith("/download") AndAlso method = "GET"
                Await HandleDownloadResult(ctx, originalPath, worker)
            ' Any DELETE under "/results/" is treated as a result deletion, with the identifier
            ' taken from the third segment.
            Case lowerPath.StartsWith("/results/") AndAlso method = "DELETE"
                Await HandleDeleteResult(ctx, originalPath, worker)
            Case lowerPath.StartsWith("/requests/") AndAlso method = "GET"
                Await HandleGetRequest(ctx, originalPath, method, worker)
            Case lowerPath = "/connections/test" AndAlso method = "POST"
                Await HandleConnectionTest(ctx, worker)
            Case lowerPath = "/requests/test" AndAlso method = "POST"
                Await HandleRequestTest(ctx, worker)
            Case lowerPath.StartsWith("/logfile/get/") AndAlso method = "GET"
                Await HandleGetLogFile(ctx, worker)
            ' Unmatched paths get a plain-text 404 rather than JSON.
            Case Else
                ctx.Response.StatusCode = 404
                Await ctx.Response.WriteAsync("Not found")
        End Select
    End Function

    ''' <summary>
    ''' Starts or stops the worker, chosen by the "mode" query value; the caller needs "Controller"
    ''' menu access with the true flag.
    ''' </summary>
    Private Async Function HandleControllerAction(ctx As IOwinContext, worker As IRequestWorker) As Task
        LogDebug("HandleControllerAction")

        ctx.Response.ContentType = "application/json"
        Dim currentUser As String = GetCurrentUserFromRequest(ctx)
        If Not _accessEvaluator.HasMenuAccess(currentUser, "Controller", True, AdministrationManager.GetUsers(), AdministrationManager.GetRoles()) Then
            ctx.Response.StatusCode = 403
            Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Access denied"}))
            Exit Function
        End If
        Dim json As String = ""
        Dim statusCode As Integer = 200
        Try
            Dim mode As String = ctx.Request.Query("mode")
            If String.IsNullOrWhiteSpace(mode) Then
                statusCode = 400
                json = JsonConvert.SerializeObject(New With {.success = False, .error = "Missing mode parameter"})
                ctx.Response.StatusCode = statusCode
                Await ctx.Response.WriteAsync(json)
                Exit Function
            End If
            ' Mode matching ignores case, but the response echoes the mode exactly as sent, so
            ' "Start" answers with mode "Start".
            Select Case mode.ToLower()
                Case "start"
                    worker.Start()
                Case "stop"
                    worker.Stop()
                Case Else
                    statusCode = 400
                    json = JsonConvert.SerializeObject(New With {.success = False, .error = "Invalid mode value"})
                    ctx.Response.StatusCode = statusCode
                    Await ctx.Response.WriteAsync(json)
                    Exit Function
            End Select
            json = JsonConvert.SerializeObject(New With {.success = True, .mode = mode})
        Catch ex As Exception
            Logger.Logger.Error("HandleControllerAction failed", ex)
            statusCode = 500
            json = JsonConvert.SerializeObject(New With {.success = False, .error = "An internal error occurred"})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' Returns the request list, filtered to what the header user may see; with no user the full
    ''' list is returned.
    ''' </summary>
    Private Async Function HandleGetRequests(ctx As IOwinContext, worker As IRequestWorker) As Task
        LogDebug("HandleGetRequests")

        ctx.Response.ContentType = "application/json"
        Dim json As String = ""
        Dim statusCode As Integer = 200
        Try
            Dim requestList As List(Of RequestListItem) = worker.GetRequestList()
            Dim currentUser As String = GetCurrentUserFromRequest(ctx)
            If Not String.IsNullOrWhiteSpace(currentUser) Then
                requestList = FilterVisibleRequestsForUser(requestList, worker, currentUser)
            End If
            json = JsonConvert.SerializeObject(requestList)
        Catch ex As Exception
            Logger.Logger.Error("HandleGetRequests failed", ex)
            statusCode = 500
            json = JsonConvert.SerializeObject(New With {.error = "Failed to retrieve requests"})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(json)
    End Function

    ''' <summary>
    ''' For update and delete the key is the fourth path segment, so "/requests/delete/R%201" gives
    ''' "R 1"; create needs no key. Any path under these prefixes that is not update or create is
    ''' treated as a delete.
    ''' </summary>
    Private Async Function HandleRequestModification(ctx As IOwinContext, originalPath As String, lowerPath As String, method As String, worker As IRequestWorker) As Task
        LogDebug("HandleRequestModification", method & " " & lowerPath)
        Logger.Logger.Info("RequestRouter: Request modification path: " & lowerPath)

        Dim requestKey As String = String.Empty
        If Not lowerPath.StartsWith("/requests/create") Then
            Dim parts As String() = originalPath.Split("/"c)
            If parts.Length < 4 OrElse String.IsNullOrWhiteSpace(parts(3)) Then
                ctx.Response.StatusCode = 400
                Await ctx.Response.WriteAsync(JsonConvert.SerializeObject(New With {.error = "Invalid request key"}))
                Exit Function
            End If

            requestKey = Uri.UnescapeDataString(parts(3))
        End If

        Dim responseJson As String = ""
        Dim statusCode As Integer = 200
        Try
            If lowerPath.StartsWith("/requests/update") OrElse lowerPath.StartsWith("/requests/create") Then
                responseJson = Await HandleRequestUpdate(ctx, originalPath, lowerPath, requestKey, worker)
            Else
                responseJson = Await HandleRequestDelete(ctx, requestKey, worker)
            End If
            ' The status already on the context is kept, so the 400 and 403 set by
            ' HandleRequestUpdate or HandleRequestDelete survive; exceptions from either become
            ' 500 with their message.
            statusCode = ctx.Response.StatusCode
        Catch ex As Exception
            Logger.Logger.Error("HandleRequestModification failed", ex)
            statusCode = 500
            responseJson = JsonConvert.SerializeObject(New With {.error = "Request modification failed: " & ex.Message})
        End Try
        ctx.Response.StatusCode = statusCode
        Await ctx.Response.WriteAsync(responseJson)
    End Function
End Class
