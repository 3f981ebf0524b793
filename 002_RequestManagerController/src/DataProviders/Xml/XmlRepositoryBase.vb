' Gives the XML repositories their shared file handling. It resolves a base directory once, builds
' file paths under it, and loads a document or seeds it from a default string. Saving goes through
' XmlFileHelper.SaveXmlDocumentAtomic, and helpers write child elements, attributes and quoted
' XPath literals. Subclasses call LoadOrCreate or XmlFileHelper.LoadXmlDocument, change nodes with
' SetOrCreateChild and SetOrCreateAttribute, then call Save with the same file name.
Imports System.IO
Imports System.Xml

Namespace DataProviders.Xml
    Public MustInherit Class XmlRepositoryBase
        Private ReadOnly _baseDirectory As String

        Protected Sub New(baseDirectory As String)
            If String.IsNullOrWhiteSpace(baseDirectory) Then
                Throw New ArgumentException("XML repository directory is required.", "baseDirectory")
            End If

            ' The path is resolved against the current directory once, here, so later changes to
            ' the working directory do not move the files.
            _baseDirectory = Path.GetFullPath(baseDirectory)
        End Sub

        Protected Function GetPath(fileName As String) As String
            Return Path.Combine(_baseDirectory, fileName)
        End Function

        ''' <summary>
        ''' When the file is missing, the default XML is parsed and saved immediately, so the
        ''' caller's later Save overwrites a file that already exists.
        ''' </summary>
        Protected Function LoadOrCreate(fileName As String, defaultXml As String) As XmlDocument
            Dim path As String = GetPath(fileName)

            If File.Exists(path) Then
                Return XmlFileHelper.LoadXmlDocument(path)
            End If

            ' Clearing XmlResolver stops the seed document from fetching any external resources
            ' while it is parsed.
            Dim xmlDoc As New XmlDocument() With {
                .XmlResolver = Nothing
            }
            xmlDoc.LoadXml(defaultXml)
            Save(fileName, xmlDoc)
            Return xmlDoc
        End Function

        Protected Sub Save(fileName As String, document As XmlDocument)
            XmlFileHelper.SaveXmlDocumentAtomic(document, GetPath(fileName))
        End Sub

        Protected Shared Sub SetOrCreateChild(document As XmlDocument, parent As XmlNode, childName As String, value As String)
            ' childName is evaluated as a relative XPath, so only the first matching child is
            ' updated. InnerText then replaces everything inside it, and Nothing becomes an empty
            ' string.
            Dim childNode As XmlNode = parent.SelectSingleNode(childName)

            If childNode Is Nothing Then
                childNode = document.CreateElement(childName)
                parent.AppendChild(childNode)
            End If

            childNode.InnerText = If(value, "")
        End Sub

        Protected Shared Sub SetOrCreateAttribute(document As XmlDocument, node As XmlNode, name As String, value As String)
            ' The attribute is created before its value is set, so the indexer on the next line
            ' always finds it. This relies on node being an element, whose Attributes collection
            ' exists.
            If node.Attributes(name) Is Nothing Then
                node.Attributes.Append(document.CreateAttribute(name))
            End If

            node.Attributes(name).Value = If(value, "")
        End Sub

        ''' <summary>
        ''' Null becomes an empty string. The value comes back as a whole XPath string literal,
        ''' quotes included; one with both quote kinds is built with concat().
        ''' </summary>
        Protected Shared Function EscapeXPathValue(value As String) As String
            Dim text As String = If(value, String.Empty)
            If Not text.Contains("'") Then Return "'" & text & "'"
            If Not text.Contains("""") Then Return """" & text & """"
            ' For a'b"c the Replace gives a', "'", 'b"c, so the result is concat('a', "'", 'b"c').
            Return "concat('" & text.Replace("'", "', ""'"", '") & "')"
        End Function
    End Class
End Namespace
