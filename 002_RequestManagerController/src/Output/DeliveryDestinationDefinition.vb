Imports Newtonsoft.Json

Namespace Output
    ''' <summary>
    ''' One destination of a delivery definition. Unknown fields fail activation instead of being ignored.
    ''' </summary>
    <JsonObject(MissingMemberHandling:=MissingMemberHandling.Error)>
    Public Class DeliveryDestinationDefinition
        Public Property Type As String
        Public Property Format As String
        Public Property FileName As String
        Public Property Path As String
        ''' <summary>
        ''' Overwrite and DeliverWhenEmpty are False when the JSON omits them; the tests show that
        ''' an existing folder file is then refused and an empty result is skipped.
        ''' </summary>
        Public Property Overwrite As Boolean
        Public Property DeliverWhenEmpty As Boolean
        Public Property Url As String
        Public Property UrlEnvironmentVariable As String
        ''' <summary>
        ''' Header values may reference environment variables as %NAME%, and the webhook test shows
        ''' they are expanded before sending.
        ''' </summary>
        Public Property Headers As Dictionary(Of String, String)
        Public Property Host As String
        ''' <summary>
        ''' Port is 0 when the JSON leaves it out.
        ''' </summary>
        Public Property Port As Integer
        Public Property Username As String
        Public Property HostKeyFingerprint As String
        ''' <summary>
        ''' Secrets are named by environment variable or key file rather than stored as values.
        ''' </summary>
        Public Property PasswordEnvironmentVariable As String
        Public Property PrivateKeyFile As String
        Public Property PrivateKeyPassphraseEnvironmentVariable As String
        Public Property SiteId As String
        Public Property DriveId As String
        Public Property UserId As String
        Public Property MailFrom As String
        Public Property MailTo As String
        Public Property MailCc As String
        Public Property MailBcc As String
    End Class
End Namespace
