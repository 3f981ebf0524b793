' Keeps database connection definitions in a Connections.xml file inside the repository's base
' directory. Each read loads the whole file and maps every Connection element to a ConnectionData;
' each write loads the document, changes one element and saves the entire file back through the
' base class. Write methods call LoadOrCreate, so the first write creates the file from an empty
' Connections root. Reads only return an empty list when the file is absent. Updates and deletes
' find a connection by its id attribute, using an XPath literal built by EscapeXPathValue.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml

Namespace DataProviders.Xml
    Public NotInheritable Class XmlConnectionRepository
        Inherits XmlRepositoryBase
        Implements IConnectionRepository

        Private Const ConnectionDocumentName As String = "Connections.xml"
        ''' <summary>
        ''' Seed document written by LoadOrCreate the first time a write finds no file on disk.
        ''' </summary>
        Private Const EmptyDocument As String = "<?xml version=""1.0"" encoding=""utf-8""?><Connections></Connections>"

        Public Sub New(baseDirectory As String)
            MyBase.New(baseDirectory)
        End Sub

        ''' <summary>
        ''' Does not create the file, so reading from a fresh directory leaves it untouched and
        ''' yields an empty list. Elements that lack a child element or attribute still produce a
        ''' record, with that field set to an empty string.
        ''' </summary>
        Public Function GetConnections() As List(Of ConnectionData) Implements IConnectionRepository.GetConnections
            Dim result As New List(Of ConnectionData)()
            Dim path As String = GetPath(ConnectionDocumentName)
            If Not File.Exists(path) Then
                Return result
            End If

            Dim xmlDoc As XmlDocument = XmlFileHelper.LoadXmlDocument(path)
            ' The descendant axis matches Connection elements under a Connections element at any
            ' depth, not only directly under the document root.
            Dim connNodes As XmlNodeList = xmlDoc.SelectNodes("//Connections/Connection")

            If connNodes Is Nothing Then
                Return result
            End If

            For Each node As XmlNode In connNodes
                If node IsNot Nothing AndAlso node.Attributes IsNot Nothing Then
                    result.Add(New ConnectionData() With {
                        .Id = If(node.Attributes("id")?.Value, ""),
                        .Name = If(node.Attributes("name")?.Value, ""),
                        .Provider = If(node.SelectSingleNode("Provider")?.InnerText, ""),
                        .ConnectionString = If(node.SelectSingleNode("ConnectionString")?.InnerText, ""),
                        .Description = If(node.SelectSingleNode("Description")?.InnerText, "")
                    })
                End If
            Next

            Return result
        End Function

        Public Function GetConnection(id As String) As ConnectionData Implements IConnectionRepository.GetConnection
            ' Reloads and parses the entire file on every call and compares ids
            ' case-insensitively, returning the first match or Nothing. The XPath @id equality
            ' used by UpdateConnection and DeleteConnection is case-sensitive.
            Return GetConnections().FirstOrDefault(Function(connection) String.Equals(connection.Id, id, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddConnection(connectionData As ConnectionData) Implements IConnectionRepository.AddConnection
            ' Only a non-blank name is required. A blank id is replaced by a new GUID, and no
            ' check is made for an existing connection with the same id, so a repeated id adds a
            ' second element.
            If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Name) Then
                Throw New ArgumentException("Connection data is invalid")
            End If

            ' Creates and saves the empty document first if the file does not exist yet.
            Dim xmlDoc As XmlDocument = LoadOrCreate(ConnectionDocumentName, EmptyDocument)
            Dim connectionsNode As XmlNode = xmlDoc.SelectSingleNode("//Connections")

            If connectionsNode Is Nothing Then
                Throw New Exception("Connections element not found in XML")
            End If

            Dim newConnection As XmlElement = xmlDoc.CreateElement("Connection")
            SetOrCreateAttribute(xmlDoc, newConnection, "id", If(String.IsNullOrWhiteSpace(connectionData.Id), Guid.NewGuid().ToString(), connectionData.Id))
            SetOrCreateAttribute(xmlDoc, newConnection, "name", connectionData.Name)
            SetOrCreateChild(xmlDoc, newConnection, "Provider", connectionData.Provider)
            SetOrCreateChild(xmlDoc, newConnection, "ConnectionString", connectionData.ConnectionString)
            SetOrCreateChild(xmlDoc, newConnection, "Description", connectionData.Description)

            ' The new element is attached before saving. The whole document is rewritten, not just
            ' the new element.
            connectionsNode.AppendChild(newConnection)
            Save(ConnectionDocumentName, xmlDoc)
        End Sub

        Public Sub UpdateConnection(connectionData As ConnectionData) Implements IConnectionRepository.UpdateConnection
            ' The id is required because it is the only lookup key. A Nothing name or other field
            ' is stored as an empty string rather than rejected.
            If connectionData Is Nothing OrElse String.IsNullOrWhiteSpace(connectionData.Id) Then
                Throw New ArgumentException("Connection data is invalid")
            End If

            Dim xmlDoc As XmlDocument = LoadOrCreate(ConnectionDocumentName, EmptyDocument)
            ' For an id of ab'c, EscapeXPathValue yields "ab'c" in double quotes, so the predicate
            ' stays well-formed.
            Dim connNode As XmlNode = xmlDoc.SelectSingleNode("//Connections/Connection[@id=" & EscapeXPathValue(connectionData.Id) & "]")

            If connNode Is Nothing Then
                Throw New Exception("Connection not found")
            End If

            ' All four fields are overwritten; none are kept from the stored element, and any
            ' Nothing becomes an empty string.
            SetOrCreateAttribute(xmlDoc, connNode, "name", connectionData.Name)
            SetOrCreateChild(xmlDoc, connNode, "Provider", connectionData.Provider)
            SetOrCreateChild(xmlDoc, connNode, "ConnectionString", connectionData.ConnectionString)
            SetOrCreateChild(xmlDoc, connNode, "Description", connectionData.Description)

            Save(ConnectionDocumentName, xmlDoc)
        End Sub

        Public Sub DeleteConnection(id As String) Implements IConnectionRepository.DeleteConnection
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Connection ID is required")
            End If

            ' On a missing file this creates the file first, then throws below because no
            ' connection exists.
            Dim xmlDoc As XmlDocument = LoadOrCreate(ConnectionDocumentName, EmptyDocument)
            Dim connNode As XmlNode = xmlDoc.SelectSingleNode("//Connections/Connection[@id=" & EscapeXPathValue(id) & "]")

            If connNode Is Nothing Then
                Throw New Exception("Connection not found")
            End If

            If connNode.ParentNode Is Nothing Then
                Throw New Exception("Connection node has no parent")
            End If

            ' Only the first element with this id is removed; any duplicates added earlier remain.
            connNode.ParentNode.RemoveChild(connNode)
            Save(ConnectionDocumentName, xmlDoc)
        End Sub

    End Class
End Namespace
