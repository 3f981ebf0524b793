' Models a role as a name with menu and access permission pairs and three flags; the full
' constructor sets a new GUID id and clears each flag.
Imports System.Collections.Generic

Public Class RoleData
    Public Property Id As String
    Public Property Name As String
    Public Property Permissions As List(Of PermissionData)
    Public Property CanShareRequest As Boolean
    Public Property CanApproveRequest As Boolean
    Public Property CanSelfAppprove As Boolean


    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, ByVal permissions As List(Of PermissionData))
        ' A new random id is made on each call, so same-named roles still differ.
        Me.Id = Guid.NewGuid().ToString()
        Me.Name = name
        Me.Permissions = permissions
        Me.CanShareRequest = False
        Me.CanApproveRequest = False
        Me.CanSelfAppprove = False
    End Sub
End Class

Public Class PermissionData
    Public Property Menu As String
    Public Property Access As String


    Public Sub New()
    End Sub

    Public Sub New(ByVal menu As String, ByVal access As String)
        Me.Menu = menu
        Me.Access = access
    End Sub
End Class
