Imports System.IO
Imports System.Xml

Namespace Sources
    Public NotInheritable Class SourceCheckpointStore
        Private Shared ReadOnly SyncRoot As New Object()
        ''' <summary>
        ''' The private constructor stops instances; all members are shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Read(ByVal requestKey As String, ByVal checkpointType As String) As String
            SyncLock SyncRoot
                Dim filePath = GetPath()
                If Not File.Exists(filePath) Then Return String.Empty
                Dim node = FindNode(XmlFileHelper.LoadXmlDocument(filePath), requestKey, checkpointType)
                ' Returns an empty string for a missing file, a missing Checkpoint element, or a
                ' missing value attribute alike.
                Return If(If(node Is Nothing, Nothing, node.Attributes("value")?.Value), String.Empty)
            End SyncLock
        End Function

        Public Shared Sub Write(ByVal requestKey As String, ByVal checkpointType As String, ByVal value As String)
            SyncLock SyncRoot
                Dim filePath = GetPath()
                Dim doc As XmlDocument
                If File.Exists(filePath) Then
                    doc = XmlFileHelper.LoadXmlDocument(filePath)
                Else
                    doc = New XmlDocument()
                    doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                    doc.AppendChild(doc.CreateElement("SourceCheckpoints"))
                End If
                Dim node = FindNode(doc, requestKey, checkpointType)
                ' Write only adds an element when FindNode finds none, so each key and type pair
                ' has at most one element.
                If node Is Nothing Then
                    node = doc.CreateElement("Checkpoint")
                    SetAttribute(doc, node, "requestKey", requestKey)
                    SetAttribute(doc, node, "type", checkpointType)
                    doc.DocumentElement.AppendChild(node)
                End If
                SetAttribute(doc, node, "value", If(value, String.Empty))
                ' The "o" format keeps the full precision and the UTC marker of the timestamp.
                SetAttribute(doc, node, "updatedAtUtc", DateTime.UtcNow.ToString("o"))
                XmlFileHelper.SaveXmlDocumentAtomic(doc, filePath)
            End SyncLock
        End Sub

        Private Shared Function GetPath() As String
            Return Path.Combine(GlobalUtility.XmlConfigDirectory, "SourceCheckpoints.xml")
        End Function

        Private Shared Sub SetAttribute(ByVal document As XmlDocument, ByVal node As XmlNode, ByVal name As String, ByVal value As String)
            Dim attributeNode = node.Attributes(name)
            If attributeNode Is Nothing Then
                attributeNode = document.CreateAttribute(name)
                node.Attributes.Append(attributeNode)
            End If
            ' Null is stored as an empty string. Because FindNode also treats a null key or type
            ' as empty, null and "" address the same checkpoint.
            attributeNode.Value = If(value, String.Empty)
        End Sub

        Private Shared Function FindNode(ByVal document As XmlDocument, ByVal requestKey As String, ByVal checkpointType As String) As XmlNode
            For Each node As XmlNode In document.SelectNodes("/SourceCheckpoints/Checkpoint")
                ' The match is ordinal and case-sensitive on both attributes. An element that
                ' lacks either attribute compares as Nothing and never matches.
                If String.Equals(node.Attributes?("requestKey")?.Value, If(requestKey, String.Empty), StringComparison.Ordinal) AndAlso
                   String.Equals(node.Attributes?("type")?.Value, If(checkpointType, String.Empty), StringComparison.Ordinal) Then
                    Return node
                End If
            Next
            Return Nothing
        End Function
    End Class
End Namespace
