Imports log4net.Core
Imports System.Xml

''' <summary>
''' Each method loads, changes and saves one whole file from the xml_config directory. Failures are
''' rethrown with the procedure name prefixed to the message.
''' </summary>
Public Class XMLUtil
    Public Shared Sub UpdateXMLNode(ByVal tsNode As String, ByVal tsValue As String, ByVal tsFileName As String)
        Dim msProcedureName As String = "UpdateXMLNode"
        
        Try
            ' Use XmlFileHelper for synchronized file access
            XmlFileHelper.ModifyXmlDocument(GetXmlConfigFilePath(tsFileName), Sub(xmlDoc)
                ' SelectSingleNode acts only on the first match of the XPath; other matches stay
                ' unchanged.
                Dim toNode As XmlNode = xmlDoc.SelectSingleNode(tsNode)
                If toNode Is Nothing Then
                    Throw New Exception("XML node not found: " & tsNode)
                End If
                
                ' InnerText replaces all children of the node with a single text node. Markup in
                ' tsValue is stored as escaped text.
                toNode.InnerText = tsValue
            End Sub)
        Catch ex As Exception
            ' Save failures are already wrapped by XmlFileHelper, so the original exception can
            ' sit two InnerExceptions deep.
            Throw New Exception(msProcedureName & ": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates an XML node with new child nodes defined by an XML fragment string.
    ''' This is much faster than the object-based approach for large updates.
    ''' </summary>
    ''' <param name="tsNode">XPath to the node to update</param>
    ''' <param name="tsXmlFragment">XML string containing the new child nodes (without parent node)</param>
    ''' <param name="tsFileName">XML configuration file name</param>
    Public Shared Sub UpdateXMLNodeFromXmlFragment(ByVal tsNode As String, ByVal tsXmlFragment As String, ByVal tsFileName As String)
        Dim msProcedureName As String = "UpdateXMLNodeFromXmlFragment"
        Dim startTime As DateTime = DateTime.Now

        Try
            Logger.Log.Info(msProcedureName & ": START - XPath: " & tsNode)
            ' A Nothing fragment fails here on .Length, before the file is opened.
            Logger.Log.Info(msProcedureName & ": Fragment size: " & tsXmlFragment.Length & " chars")

            ' Use XmlFileHelper for synchronized file access
            XmlFileHelper.ModifyXmlDocument(GetXmlConfigFilePath(tsFileName), Sub(xmlDoc)
                ' The selected node itself is replaced, not just its children. The fragment must
                ' repeat the element if it should stay.
                Dim toNode As XmlNode = xmlDoc.SelectSingleNode(tsNode)
                If toNode Is Nothing Then
                    Logger.Log.Error(msProcedureName & ": Node not found with XPath: " & tsNode)
                    Throw New Exception("Node not found: " & tsNode)
                End If

                ' Get the parent node - we need to replace the selected node with its content
                ' because the fragment contains child nodes (without a parent wrapper)
                Dim toParentNode As XmlNode = toNode.ParentNode
                ' Selecting the root element gives the XmlDocument as parent, not Nothing.
                If toParentNode Is Nothing Then
                    Throw New Exception("Node has no parent: " & tsNode)
                End If

                ' Create a document fragment from the XML string
                Dim toFragment = xmlDoc.CreateDocumentFragment()
                ' Parsing happens here; a malformed fragment throws and nothing is saved. An empty
                ' fragment leaves the selected node removed with nothing in its place.
                toFragment.InnerXml = tsXmlFragment

                ' Replace the node with the fragment contents
                toParentNode.ReplaceChild(toFragment, toNode)
            End Sub)

            ' Elapsed time covers load, modification and save together.
            Dim totalElapsed As Double = DateTime.Now.Subtract(startTime).TotalMilliseconds
            Logger.Log.Info(msProcedureName & ": COMPLETED in " & totalElapsed & " ms (" & (totalElapsed / 1000).ToString("F2") & " seconds)")
        Catch ex As Exception
            Dim totalElapsed As Double = DateTime.Now.Subtract(startTime).TotalMilliseconds
            Logger.Log.Error(msProcedureName & ": FAILED after " & totalElapsed & " ms - " & ex.Message, ex)
            ' The file name is logged only on failure.
            Logger.Log.Info(msProcedureName & ": filename: " & tsFileName)
            Throw New Exception(msProcedureName & ": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds new XML nodes to a parent node defined by an XML fragment string.
    ''' This does NOT replace existing nodes - it only adds new ones.
    ''' </summary>
    ''' <param name="tsNode">XPath to the parent node where new nodes will be added</param>
    ''' <param name="tsXmlFragment">XML string containing the new child nodes (without parent node)</param>
    ''' <param name="tsFileName">XML configuration file name</param>
    Public Shared Sub AddXMLNodeFromXmlFragment(ByVal tsNode As String, ByVal tsXmlFragment As String, ByVal tsFileName As String)
        Dim msProcedureName As String = "AddXMLNodeFromXmlFragment"
        Dim startTime As DateTime = DateTime.Now

        Try
            Logger.Log.Info(msProcedureName & ": START - Parent XPath: " & tsNode)
            ' A Nothing fragment fails here on .Length, before the file is opened.
            Logger.Log.Info(msProcedureName & ": Fragment size: " & tsXmlFragment.Length & " chars")

            ' Use XmlFileHelper for synchronized file access
            XmlFileHelper.ModifyXmlDocument(GetXmlConfigFilePath(tsFileName), Sub(xmlDoc)
                ' Time the XPath query
                Dim phaseStart As DateTime = DateTime.Now
                Logger.Log.Info(msProcedureName & ": Searching for parent node with XPath...")
                Dim toParentNode As XmlNode = xmlDoc.SelectSingleNode(tsNode)
                Logger.Log.Info(msProcedureName & ": XPath search completed in " & DateTime.Now.Subtract(phaseStart).TotalMilliseconds & " ms")

                ' The same timer variable is reset to time each following phase separately.
                phaseStart = DateTime.Now
                If toParentNode Is Nothing Then
                    Logger.Log.Error(msProcedureName & ": Parent node not found: " & tsNode)
                    Throw New Exception("parentNode not found: " & tsNode)
                End If

                ' Create a document fragment from the XML string
                Logger.Log.Info(msProcedureName & ": Creating XML fragment...")
                Dim toFragment = xmlDoc.CreateDocumentFragment()
                toFragment.InnerXml = tsXmlFragment
                Logger.Log.Info(msProcedureName & ": Fragment created in " & DateTime.Now.Subtract(phaseStart).TotalMilliseconds & " ms")

                ' Append the fragment contents to the parent node
                phaseStart = DateTime.Now
                Logger.Log.Info(msProcedureName & ": Appending fragment to parent node...")
                ' Appending a fragment moves all its children to the end of the parent. Existing
                ' children are kept, and duplicates are not checked.
                toParentNode.AppendChild(toFragment)
                Logger.Log.Info(msProcedureName & ": Fragment appended in " & DateTime.Now.Subtract(phaseStart).TotalMilliseconds & " ms")
            End Sub)

            Dim totalElapsed As Double = DateTime.Now.Subtract(startTime).TotalMilliseconds
            Logger.Log.Info(msProcedureName & ": COMPLETED in " & totalElapsed & " ms (" & (totalElapsed / 1000).ToString("F2") & " seconds)")
        Catch ex As Exception
            Dim totalElapsed As Double = DateTime.Now.Subtract(startTime).TotalMilliseconds
            Logger.Log.Error(msProcedureName & ": FAILED after " & totalElapsed & " ms - " & ex.Message, ex)
            Throw New Exception(msProcedureName & ": " & ex.Message, ex)
        End Try
    End Sub

    Public Shared Sub UpdateXMLAttribute(ByVal tsNode As String, ByVal tsAttribute As String, ByVal tsValue As String, ByVal tsFileName As String)
        Dim msProcedureName As String = "UpdateXMLAttribute"

        Try
            ' Use XmlFileHelper for synchronized file access
            XmlFileHelper.ModifyXmlDocument(GetXmlConfigFilePath(tsFileName), Sub(xmlDoc)
                Dim toNode As XmlNode = xmlDoc.SelectSingleNode(tsNode)
                If toNode Is Nothing Then
                    Throw New Exception("XML node not found: " & tsNode)
                End If

                ' Attributes is Nothing for non-element nodes such as text or comment nodes.
                If toNode.Attributes Is Nothing Then
                    Throw New Exception("Node has no attributes: " & tsNode)
                End If

                ' Only an existing attribute is updated; a missing one is never created.
                Dim attrib As XmlNode = toNode.Attributes.GetNamedItem(tsAttribute)
                If attrib Is Nothing Then
                    Throw New Exception("XML attribute not found: " & tsAttribute & " on node: " & tsNode)
                End If

                attrib.Value = tsValue
            End Sub)
        Catch ex As Exception
            Throw New Exception(msProcedureName & ": " & ex.Message, ex)
        End Try
    End Sub

    Public Shared Sub DeleteXMLNode(ByVal tsNode As String, ByVal tsFileName As String)
        Dim msProcedureName As String = "DeleteXMLNode"

        Try
            ' Use XmlFileHelper for synchronized file access
            XmlFileHelper.ModifyXmlDocument(GetXmlConfigFilePath(tsFileName), Sub(xmlDoc)
                Dim toNode As XmlNode = xmlDoc.SelectSingleNode(tsNode)
                If toNode Is Nothing Then
                    Throw New Exception("Node not found: " & tsNode)
                End If

                Dim toParentNode As XmlNode = toNode.ParentNode
                If toParentNode Is Nothing Then
                    Throw New Exception("Node has no parent, cannot delete: " & tsNode)
                End If

                ' Removes the node with its whole subtree, and only the first XPath match.
                toParentNode.RemoveChild(toNode)
            End Sub)
        Catch ex As Exception
            Throw New Exception(msProcedureName & ": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get the full path for a config file in the xml_config directory
    ''' </summary>
    Public Shared Function GetXmlConfigFilePath(ByVal fileName As String) As String
        ' If fileName is an absolute path, Path.Combine ignores the config directory and returns
        ' fileName itself.
        Return IO.Path.Combine(GlobalUtility.XmlConfigDirectory, fileName)
    End Function

End Class
