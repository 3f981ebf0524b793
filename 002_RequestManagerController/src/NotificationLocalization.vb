' Builds the HTML fragments and subject lines for request-result and review notifications, in
' French or English. IsFrench decides the language: it uses the explicit argument if one is given,
' otherwise the "Notifications"/"Language" setting with "fr" as default. Every builder calls
' IsFrench itself, so a call without a language reads the setting again each time. Caller-supplied
' text is encoded before it is inserted, with WebUtility.HtmlEncode in ResultHeader and
' ReviewSubject and SecurityElement.Escape in ReviewBody.
Imports System.Globalization
Imports System.Net
Imports System.Security

Public NotInheritable Class NotificationLocalization
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only "en" or "english", in any letter case, selects English. Null or whitespace falls back
    ''' to the setting, and any other value, such as "de", yields French.
    ''' </summary>
    Public Shared Function IsFrench(Optional language As String = Nothing) As Boolean
        Dim selectedLanguage As String = If(String.IsNullOrWhiteSpace(language), AdministrationManager.GetSettingValue("Notifications", "Language", "fr"), language)
        Return Not String.Equals(selectedLanguage, "en", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(selectedLanguage, "english", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function ResultHeader(subject As String, executionDate As Date, includeDate As Boolean, Optional language As String = Nothing) As String
        Dim french As Boolean = IsFrench(language)
        Dim label As String = If(french, "Résultat de la requête", "Result of request")
        Dim html As String = WebUtility.HtmlEncode(If(subject, String.Empty))

        If includeDate Then
            ' The timestamp uses an invariant 24-hour pattern, so it reads the same in both
            ' languages whatever the server culture is.
            Return String.Format(CultureInfo.InvariantCulture, "<p>{0} '{1}' {2} {3}</p><br/>", label, html, If(french, "exécutée le", "executed on"), executionDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        End If

        ' Without a date, the header is just the label and the quoted, encoded subject.
        Return "<p>" & label & " '" & html & "'</p><br/>"
    End Function

    Public Shared Function NoDataMessage(Optional language As String = Nothing) As String
        Return If(IsFrench(language),
                  "<p>La requête n’a retourné aucune donnée.</p>",
                  "<p>Request returned no data.</p>")
    End Function

    Public Shared Function RecordCountLabel(count As Integer, Optional language As String = Nothing) As String
        ' The count is formatted invariantly, so 1500 appears as "1500" with no group separator.
        Return If(IsFrench(language), "<br/>Nombre d’enregistrements : ", "<br/>Record count: ") & count.ToString(CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ReviewSubject(requestKey As String, Optional language As String = Nothing) As String
        Dim escaped As String = WebUtility.HtmlEncode(If(requestKey, String.Empty))
        Return If(IsFrench(language), "Mise à jour de la révision de la requête : ", "Request review updated: ") & escaped
    End Function

    Public Shared Function ReviewStatus(value As String, Optional language As String = Nothing) As String
        ' Trimming and upper-casing let " auto_approved " match. Unmatched values are returned
        ' exactly as passed, untrimmed, with null becoming empty.
        Dim normalized As String = (If(value, String.Empty)).Trim().ToUpperInvariant()
        If Not IsFrench(language) Then
            ' English maps only two codes, so APPROVED, REJECTED and PENDING come back unchanged.
            Select Case normalized
                Case "AUTO_APPROVED" : Return "Automatically approved"
                Case "SELF_APPROVED" : Return "Self-approved"
                Case Else : Return If(value, String.Empty)
            End Select
        End If

        Select Case normalized
            Case "AUTO_APPROVED" : Return "approuvée automatiquement"
            Case "APPROVED" : Return "approuvée"
            Case "REJECTED" : Return "refusée"
            Case "PENDING" : Return "en attente"
            Case "SELF_APPROVED" : Return "approuvée par l’auteur"
            Case Else : Return If(value, String.Empty)
        End Select
    End Function

    Public Shared Function ReviewBody(requestKey As String, title As String, reviewStatus As String, comment As String, approver As String, Optional language As String = Nothing) As String
        Dim encodedKey As String = SecurityElement.Escape(If(requestKey, String.Empty))
        Dim encodedTitle As String = SecurityElement.Escape(If(title, String.Empty))
        ' The status is localized before it is escaped, so the translated wording is escaped too.
        Dim encodedStatus As String = SecurityElement.Escape(NotificationLocalization.ReviewStatus(reviewStatus, language))
        Dim encodedApprover As String = SecurityElement.Escape(If(approver, String.Empty))
        Dim encodedComment As String = SecurityElement.Escape(If(comment, String.Empty))

        If IsFrench(language) Then
            Return "<p>La requête <b>" & encodedKey & "</b> (" & encodedTitle & ") a été <b>" & encodedStatus & "</b>.</p>" &
                   "<p><b>Responsable de la décision :</b> " & encodedApprover & "</p>" &
                   "<p><b>Commentaire :</b><br/>" & encodedComment & "</p>"
        End If

        Return "<p>Request <b>" & encodedKey & "</b> (" & encodedTitle & ") was <b>" & encodedStatus & "</b>.</p>" &
               "<p><b>Approver:</b> " & encodedApprover & "</p>" &
               "<p><b>Comment:</b><br/>" & encodedComment & "</p>"
    End Function
End Class
