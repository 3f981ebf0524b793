' Holds a user account: name, email, disabled flag, expiration, comments and role names as
' strings.
Imports System.Collections.Generic

Public Class UserData
    Public Property Username As String
    Public Property Email As String
    Public Property Disabled As Boolean
    Public Property ExpirationDate As String
    Public Property Comments As String
    Public Property Roles As List(Of String)


    Public Sub New()
        Me.Roles = New List(Of String)()
    End Sub

    Public Sub New(ByVal username As String, ByVal roles As List(Of String))
        Me.Username = username
        ' A Nothing roles argument becomes an empty list, so Roles is set by both constructors.
        Me.Roles = If(roles, New List(Of String)())
        Me.Disabled = False
        Me.ExpirationDate = ""
        Me.Comments = ""
        Me.Email = ""
    End Sub
End Class
