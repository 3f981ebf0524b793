' Declares storage for roles, users and groups, plus lookups of the available menus, each user's
' permissions and the groups returned for a given user.
Imports System.Collections.Generic

Public Interface IIdentityRepository
    ' --- Roles ---
    Function GetAvailableMenus() As List(Of String)
    Function GetRoles() As List(Of RoleData)
    Sub AddRole(roleData As RoleData)
    ''' <summary>
    ''' Roles and groups are updated by an id passed separately from the data object.
    ''' </summary>
    Sub UpdateRole(roleId As String, roleData As RoleData)
    Sub DeleteRole(roleId As String)

    ' --- Users ---
    Function GetUsers() As List(Of UserData)
    Sub AddUser(userData As UserData)
    ''' <summary>
    ''' Users are keyed by username rather than by a separate id.
    ''' </summary>
    Sub UpdateUser(username As String, userData As UserData)
    Sub DeleteUser(username As String)
    ''' <summary>
    ''' Permissions come back as pairs of strings.
    ''' </summary>
    Function GetUserPermissions(username As String) As Dictionary(Of String, String)

    ' --- Groups / Directory ---
    Function GetGroups() As List(Of GroupData)
    Function GetGroupsForUser(currentUsername As String) As List(Of GroupData)
    Sub AddGroup(groupData As GroupData)
    Sub UpdateGroup(groupId As String, groupData As GroupData)
    Sub DeleteGroup(groupId As String)
End Interface
