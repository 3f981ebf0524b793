Imports RequestManager.Controller

''' <summary>
''' Mails a review decision to every user who may edit the request.
''' </summary>
Public Class ReviewNotificationService
    Private ReadOnly _accessEvaluator As New RequestAccessEvaluator()

    ''' <summary>
    ''' Returns quietly when details are Nothing or when no address resolves; otherwise it sends one
    ''' mail to all recipients, joined by semicolons.
    ''' </summary>
    Public Sub NotifyUsersWithUpdateAccess(details As RequestDetails, status As String, comment As String, approver As String, language As String)
        If details Is Nothing Then Return
        ' Groups, users and roles are read once here and then reused for each user's access check.
        Dim groups = AdministrationManager.GetGroups()
        Dim users = AdministrationManager.GetUsers()
        Dim roles = AdministrationManager.GetRoles()
        ' Disabled users are skipped before the access check; the query is deferred and runs when
        ' the resolver enumerates it.
        Dim editors = users.Where(Function(user) Not user.Disabled AndAlso _accessEvaluator.CanEditRequest(details, user.Username, groups, users, roles)).
                            Select(Function(user) user.Username)
        Dim recipients = EmailResolver.ResolveRecipientEmailAddresses(editors)
        If recipients.Count = 0 Then
            Logger.Logger.Info("ReviewNotificationService: no recipient for request " & details.Key)
            Return
        End If

        ' The decision is already stored, so a mail failure is logged and does not undo it.
        Try
            ' Cc and Bcc are empty, and the subject and body come from NotificationLocalization
            ' for the given language.
            GlobalUtility.SendApplicationEmail(AdministrationManager.GetSettingValue("Email", "FromAddress", ""),
                                               String.Join(";", recipients), "", "",
                                               NotificationLocalization.ReviewSubject(details.Key, language),
                                               NotificationLocalization.ReviewBody(details.Key, details.Title, status, comment, approver, language))
        Catch ex As Exception
            Logger.Logger.Error("ReviewNotificationService: mail for request " & details.Key & " failed", ex)
        End Try
    End Sub
End Class
