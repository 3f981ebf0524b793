Imports System.Threading

Namespace Output
    ''' <summary>
    ''' One run's generated data and standard mail fields, handed to every destination.
    ''' </summary>
    Public Class DeliveryContext
        Public Property RequestKey As String
        Public Property Data As DataSet
        Public Property Subject As String
        Public Property HtmlBody As String
        Public Property DefaultFormat As String
        Public Property MailFrom As String
        Public Property MailTo As String
        Public Property MailCc As String
        Public Property MailBcc As String
        Public Property CancellationToken As CancellationToken
    End Class
End Namespace
