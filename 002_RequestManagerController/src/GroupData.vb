Imports System.Collections.Generic

''' <summary>
''' Members starts as Nothing, because no constructor creates the list, so check it before use.
''' </summary>
Public Class GroupData
    Public Property Id As String
    Public Property Name As String
    Public Property Owner As String
    Public Property Visibility As String
    Public Property Members As List(Of GroupMember)
End Class
