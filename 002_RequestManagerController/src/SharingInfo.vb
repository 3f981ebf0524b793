' Holds sharing targets: groups by id and name, and users each with an access string.
Imports System.Collections.Generic

Public Class SharingInfo
    Public Property Groups As List(Of SharedGroup)
    Public Property Users As List(Of SharedUser)

    ''' <summary>
    ''' Starts both lists empty so callers can add entries without null checks.
    ''' </summary>
    Public Sub New()
        Groups = New List(Of SharedGroup)()
        Users = New List(Of SharedUser)()
    End Sub
End Class

Public Class SharedGroup
    Public Property Id As String
    Public Property Name As String
End Class

Public Class SharedUser
    Public Property Username As String
    Public Property Access As String
End Class
