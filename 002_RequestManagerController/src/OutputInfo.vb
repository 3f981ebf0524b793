''' <summary>
''' Holds output settings with no logic: HTML top and bottom text, count and row-number flags, mail
''' recipients, XSLT file or inline content, JSON-to-XML and attachment options, template files,
''' destination and a store flag; strings start as Nothing and flags as False.
''' </summary>
Public Class OutputInfo
    Public Property Type As String
    Public Property HTML_Top As String
    Public Property HTML_Bottom As String
    Public Property AddRecordCount As Boolean
    Public Property AddRowNumber As Boolean
    Public Property MailFrom As String
    Public Property MailBCC As String
    Public Property MailCC As String
    Public Property MailNoDATA As String
    Public Property MailTO As String
    Public Property XsltFileName As String
    Public Property XsltContent As String
    Public Property ConvertJsonToXml As Boolean
    Public Property AttachmentFormat As String
    Public Property HtmlTemplateFile As String
    Public Property EmailTemplateFile As String
    Public Property DestinationDefinition As String
    Public Property StoreResult As Boolean
End Class
