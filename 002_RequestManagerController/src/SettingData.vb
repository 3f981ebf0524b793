' Describes one configuration setting: section, key, string value, type, required flag, optional
' Min and Max bounds, encryption flag, description and allowed choices.
Imports System.Collections.Generic

Public Class SettingData
    Public Property SectionName As String
    Public Property Key As String
    Public Property Value As String
    Public Property Type As String
    Public Property Required As Boolean
    Public Property Min As Integer?
    Public Property Max As Integer?
    Public Property Encrypted As Boolean
    Public Property Description As String
    Public Property DescriptionKey As String
    Public Property Choices As List(Of String)

    ''' <summary>
    ''' Both constructors create an empty Choices list, so it is never Nothing right after
    ''' construction.
    ''' </summary>
    Public Sub New()
        Me.Choices = New List(Of String)()
    End Sub

    Public Sub New(ByVal sectionName As String, ByVal key As String, ByVal value As String)
        Me.SectionName = sectionName
        Me.Key = key
        Me.Value = value
        Me.Choices = New List(Of String)()
    End Sub
End Class
