''' <summary>
''' Name, type and content as Base64 text; nothing here decodes it.
''' </summary>
Public Class FileUploadRequest
    Public Property Name As String
    Public Property Type As String
    Public Property ContentBase64 As String
End Class
