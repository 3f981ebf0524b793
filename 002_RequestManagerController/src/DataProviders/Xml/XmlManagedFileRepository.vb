' Keeps managed-file metadata in a Files.xml file inside the base directory. Each File element is
' identified by its Type and Name child elements, not by an attribute. Reads parse the whole file
' and map every File element, while an upsert or delete loads the document, finds the File
' matching both Type and Name through an escaped XPath predicate, changes it and saves the full
' file. The write paths create the file on first use through LoadOrCreate; the read path does not.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml

Namespace DataProviders.Xml
    Public NotInheritable Class XmlManagedFileRepository
        Inherits XmlRepositoryBase
        Implements IManagedFileRepository

        Private Const MetadataDocumentName As String = "Files.xml"
        Private Const EmptyDocument As String = "<?xml version=""1.0"" encoding=""utf-8""?><Files></Files>"

        Public Sub New(baseDirectory As String)
            MyBase.New(baseDirectory)
        End Sub

        Public Function GetFileMetadata() As List(Of FileData) Implements IManagedFileRepository.GetFileMetadata
            ' Returns an empty list when the file does not exist. Missing child elements become
            ' empty strings instead of being skipped.
            Dim result As New List(Of FileData)()
            Dim path As String = GetPath(MetadataDocumentName)
            If Not File.Exists(path) Then
                Return result
            End If

            Dim xmlDoc As XmlDocument = XmlFileHelper.LoadXmlDocument(path)
            Dim fileNodes As XmlNodeList = xmlDoc.SelectNodes("//Files/File")

            If fileNodes Is Nothing Then
                Return result
            End If

            For Each node As XmlNode In fileNodes
                If node IsNot Nothing Then
                    result.Add(New FileData() With {
                        .Name = If(node.SelectSingleNode("Name")?.InnerText, ""),
                        .Owner = If(node.SelectSingleNode("Owner")?.InnerText, ""),
                        .Type = If(node.SelectSingleNode("Type")?.InnerText, ""),
                        .UpdatedOn = If(node.SelectSingleNode("UpdatedOn")?.InnerText, ""),
                        .UpdatedBy = If(node.SelectSingleNode("UpdatedBy")?.InnerText, "")
                    })
                End If
            Next

            Return result
        End Function

        Public Sub UpsertFileMetadata(fileData As FileData) Implements IManagedFileRepository.UpsertFileMetadata
            ' Type and Name form the lookup key, so both must be non-blank. Owner, UpdatedOn and
            ' UpdatedBy may be Nothing and are then written as empty strings.
            If fileData Is Nothing OrElse String.IsNullOrWhiteSpace(fileData.Name) OrElse String.IsNullOrWhiteSpace(fileData.Type) Then
                Throw New ArgumentException("File metadata is invalid")
            End If

            Dim xmlDoc As XmlDocument = LoadOrCreate(MetadataDocumentName, EmptyDocument)
            Dim filesNode As XmlNode = xmlDoc.SelectSingleNode("//Files")

            If filesNode Is Nothing Then
                Throw New Exception("Files element not found in XML")
            End If

            ' Matches on the text of the Type and Name child elements. For Type "report" and Name
            ' "Q1 'draft'", the name literal is built with double quotes, giving Name="Q1
            ' 'draft'".
            Dim fileNode As XmlNode = xmlDoc.SelectSingleNode("//Files/File[Type=" & EscapeXPathValue(fileData.Type) & " and Name=" & EscapeXPathValue(fileData.Name) & "]")

            ' With no match, a new empty File element is appended first. The same writes below
            ' then fill it, so insert and update share one code path.
            If fileNode Is Nothing Then
                fileNode = xmlDoc.CreateElement("File")
                filesNode.AppendChild(fileNode)
            End If

            ' Writing Type and Name again keeps them correct on a newly created element and leaves
            ' an existing element's key unchanged.
            SetOrCreateChild(xmlDoc, fileNode, "Name", fileData.Name)
            SetOrCreateChild(xmlDoc, fileNode, "Owner", fileData.Owner)
            SetOrCreateChild(xmlDoc, fileNode, "Type", fileData.Type)
            SetOrCreateChild(xmlDoc, fileNode, "UpdatedOn", fileData.UpdatedOn)
            SetOrCreateChild(xmlDoc, fileNode, "UpdatedBy", fileData.UpdatedBy)

            Save(MetadataDocumentName, xmlDoc)
        End Sub

        Public Sub DeleteFileMetadata(fileType As String, fileName As String) Implements IManagedFileRepository.DeleteFileMetadata
            If String.IsNullOrWhiteSpace(fileType) OrElse String.IsNullOrWhiteSpace(fileName) Then
                Throw New ArgumentException("File type and name are required")
            End If

            ' If Files.xml does not exist, this creates it even though there is nothing to delete.
            Dim xmlDoc As XmlDocument = LoadOrCreate(MetadataDocumentName, EmptyDocument)
            Dim fileNode As XmlNode = xmlDoc.SelectSingleNode("//Files/File[Type=" & EscapeXPathValue(fileType) & " and Name=" & EscapeXPathValue(fileName) & "]")

            ' An unknown type and name pair is silently ignored, and nothing is saved; this
            ' differs from connection deletes, which throw. Only the first matching File element
            ' is removed.
            If fileNode IsNot Nothing AndAlso fileNode.ParentNode IsNot Nothing Then
                fileNode.ParentNode.RemoveChild(fileNode)
                Save(MetadataDocumentName, xmlDoc)
            End If
        End Sub

    End Class
End Namespace
