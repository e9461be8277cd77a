' Edits and builds XmlDocument trees, serializes them, and writes XML to the current HTTP
' response. SetNodeValue changes one value in a file on disk, and MakeXPath gets or creates a
' nested element path. Converts turns a document into bytes, a string or indented text.
' XMLResponse builds a fixed root, sub-root and child-list document from its write-only properties
' and sends it. XmlBuilder returns the documents and nodes it creates so callers can compose the
' tree, then send it with XmlResponseToPage or XmlResponseToDownload.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web
Imports System.Xml


Public Class XML


#Region "Utility"
    ''' <summary>
    ''' Loads the file, changes at most one node and saves to the same path. It returns True only
    ''' when the value node was found and set. Load throws on a missing or malformed file, before
    ''' anything is written.
    ''' </summary>
    Public Shared Function SetNodeValue(xmlPath As String, selectNodeXPath As String, value As String) As Boolean
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, external DTDs or entities named in the file are not fetched while
        ' loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(xmlPath)
        Dim root As XmlNode = xmlDoc.DocumentElement

        ' Only the value child of the node that selectNodeXPath selects under the root is changed,
        ' e.g. field[id="software_folder_path"].
        Dim updated As Boolean = False
        ' The XPath is evaluated from the document element, not the document node. When several
        ' nodes match, only the first in document order is changed.
        Dim selectedNode As XmlNode = root.SelectSingleNode(selectNodeXPath)
        If selectedNode IsNot Nothing Then
            Dim nodeValue As XmlNode = selectedNode.SelectSingleNode("value")
            If nodeValue IsNot Nothing Then
                ' InnerText replaces every child of the value node with one text node, and markup
                ' characters in value are escaped, not parsed.
                nodeValue.InnerText = value
                updated = True
            End If
        End If

        ' Saves over the source file even when no matching field or value node was found, so the
        ' file is rewritten unchanged and False is returned.
        xmlDoc.Save(xmlPath)
        Return updated
    End Function

    ''' <summary>
    ''' Walks xpath one segment per call, reusing the first matching child or creating it, and
    ''' returns the node for the last segment. For "/a/b/c" the segments are a, b and c, and the
    ''' recursion runs with "b/c", then "c", then "", which returns the c node. innerXml goes only
    ''' on a newly created first-segment element, since deeper calls pass "".
    ''' </summary>
    Public Shared Function MakeXPath(doc As XmlDocument, parent As XmlNode, xpath As String, innerXml As String) As XmlNode
        ' Trimming slashes first keeps a leading or trailing "/" from making empty end segments.
        ' An empty xpath splits into one empty segment.
        Dim childnames As String() = xpath.Trim(New Char() {"/"c}).Split(New Char() {"/"c})
        Dim nodename As String = childnames(0)

        'if no child is left
        If String.IsNullOrEmpty(nodename) Then
            Return parent
        End If

        'get or create child
        Dim child = parent.SelectSingleNode(nodename)
        If child Is Nothing Then
            ' InnerXml is parsed as markup and becomes the children of the new element.
            child = parent.AppendChild(doc.CreateElement(nodename))
            child.InnerXml = innerXml
        End If

        'create subpath from next childs
        Dim xchildnames(childnames.Length - 2) As String

        For t As Integer = 0 To childnames.Length - 2
            xchildnames.SetValue(childnames(t + 1), t)
        Next
        Dim subpath As String = String.Join("/", xchildnames)
        Return MakeXPath(doc, child, subpath, "")
    End Function

#End Region

    Public Class Converts

        Public Shared Function XmlDocToBytes(xmlDoc As XmlDocument) As Byte()

            Using mstr As New System.IO.MemoryStream()
                xmlDoc.Save(mstr)
                mstr.Position = 0
                Return mstr.ToArray()
            End Using

        End Function

        Public Shared Function XmlDocToString(xmlDoc As XmlDocument) As String
            Dim mstr As New System.IO.MemoryStream()
            xmlDoc.Save(mstr)
            Dim result As String = InOut.MemoryStreamToString(mstr, System.Text.Encoding.UTF8)
            mstr.Dispose()

            ' result > "" holds for any non-empty string. IndexOf > 0 trims only when a
            ' declaration exists but does not start the text. A U+FEFF character followed by
            ' "<?xml" gives index 1 and is cut there, while text with no declaration (index -1) is
            ' kept whole.
            If result > "" AndAlso result.IndexOf("<?xml") > 0 Then
                'Fix dell'Unicode-BOM
                'EF BB BF
                result = result.Substring(result.IndexOf("<?xml"))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Indents with one tab per level and CRLF line breaks. NewLineHandling.None leaves line
        ''' breaks inside values untouched.
        ''' </summary>
        Public Shared Function IndentXML(xmlDoc As XmlDocument) As String
            Dim sb As New System.Text.StringBuilder()
            Dim settings As New System.Xml.XmlWriterSettings()
            settings.Encoding = System.Text.Encoding.UTF8
            settings.Indent = True
            settings.IndentChars = vbTab
            settings.NewLineChars = vbCrLf
            settings.NewLineHandling = System.Xml.NewLineHandling.None

            ' sb is read only after the Using ends, because disposing the writer flushes its
            ' buffered output into the builder.
            Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb, settings)
                xmlDoc.Save(writer)
            End Using

            Return sb.ToString()
        End Function

    End Class

    ''' <summary>
    ''' RootNodeName, SubRootNodeName and Nodes must all be set before ResponseToPage, because they
    ''' are read only when the document is built.
    ''' </summary>
    Public Class XMLResponse
        ''' <summary>
        ''' Each instance builds into and sends its own document.
        ''' </summary>
        Friend xmlDoc As XmlDocument

        Public WriteOnly Property RootNodeName As String
            Set(value As String)
                _rootNodeName = value
            End Set
        End Property

        Public WriteOnly Property SubRootNodeName As String
            Set(value As String)
                _subRootNodeName = value
            End Set
        End Property

        Public WriteOnly Property Nodes As List(Of Node)
            Set(value As List(Of Node))
                _nodes = value
            End Set
        End Property

        Private _rootNodeName As String, _subRootNodeName As String, _nodes As List(Of Node)

        ''' <summary>
        ''' Rebuilds xmlDoc on each call as root, then sub-root, then one element per Node in list
        ''' order. An empty list leaves only root and sub-root, and a Nothing list makes the For
        ''' Each throw.
        ''' </summary>
        Private Sub BuildXmlDocument()
            xmlDoc = New XmlDocument()
            Dim xmlRoot As XmlElement = xmlDoc.CreateElement(Me._rootNodeName)
            xmlDoc.AppendChild(xmlRoot)
            Dim subRoot As XmlElement = xmlDoc.CreateElement(Me._subRootNodeName)
            xmlRoot.AppendChild(subRoot)

            For Each n As Node In Me._nodes
                Dim nNode As XmlNode = xmlDoc.CreateElement(n.NodeName)
                ' A Node's text with an unescaped & or < makes this setter throw.
                nNode.InnerXml = n.InnerXml
                subRoot.AppendChild(nNode)
            Next
        End Sub

        ''' <summary>
        ''' Needs HttpContext.Current, so it runs only on a request thread. Clear drops earlier
        ''' buffered output so the XML is the whole body. Close ends the response, so later writes
        ''' never reach the client.
        ''' </summary>
        Public Sub ResponseToPage()
            Me.BuildXmlDocument()
            Dim bufferedResponse As HttpResponse = HttpContext.Current.Response
            bufferedResponse.Clear()
            bufferedResponse.ContentType = "text/xml"
            bufferedResponse.ContentEncoding = System.Text.Encoding.UTF8
            xmlDoc.Save(bufferedResponse.Output)
            bufferedResponse.Flush()
            bufferedResponse.Close()
        End Sub
        Public Class Node
            Public NodeName As String, InnerXml As String

            Public Sub New(_nodeName As String, _innerXml As String)
                NodeName = _nodeName
                InnerXml = _innerXml
            End Sub
        End Class
    End Class


#Region "XmlBuilder"
    Public Class XmlBuilder


        Public Class XmlNodeAttribute
            Public Name As String, Value As String

            Public Sub New(_name As String, _value As String)
                Name = _name
                Value = _value
            End Sub
        End Class

        ''' <summary>
        ''' Es: <code>XmlInitXmlDoc("obnorelweb")</code>
        ''' </summary>
        Public Shared Function XmlInitXmlDoc(rootNodeName As String) As XmlDocument
            Return XmlInitXmlDoc(rootNodeName, Nothing)
        End Function

        ''' <summary>
        ''' Es: <code>XmlInitXmlDoc("obnorelweb", New XmlNodeAttribute("atto1", "valore1"))</code>
        ''' </summary>
        Public Shared Function XmlInitXmlDoc(rootNodeName As String, attribute As XmlNodeAttribute) As XmlDocument
            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' The declaration is appended before the root so it is the first node, and Nothing for
            ' standalone keeps that attribute out.
            Dim dec As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            xmlDoc.AppendChild(dec)
            Dim xmlRoot As XmlElement = xmlDoc.CreateElement(rootNodeName)
            xmlDoc.AppendChild(xmlRoot)

            If attribute IsNot Nothing Then
                Dim xmlNodeAttribute As XmlAttribute = xmlDoc.CreateAttribute(attribute.Name)
                xmlNodeAttribute.Value = attribute.Value
                xmlRoot.Attributes.Append(xmlNodeAttribute)
            End If

            Return xmlDoc
        End Function

        ''' <summary>
        ''' Es: <code>XmlAppendNode(xmlDoc, root, "PATH", "/UploadedFiles/Images/")</code>
        ''' </summary>
        Public Shared Function XmlAppendNode(xmlDoc As XmlDocument, parentNode As XmlNode, nodeName As String, innerXml As String) As XmlNode
            ' The element is attached before InnerXml is set, so malformed innerXml throws with
            ' the empty element already in the tree.
            Dim xNode As XmlElement = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(xNode)
            xNode.InnerXml = innerXml
            Return xNode
        End Function

        ''' <summary>
        ''' Es: <code>XmlAppendNode(xmlDoc, root, "RandomNumber", "RN", Random.Rand(10, 99))</code>
        ''' </summary>
        Public Shared Function XmlAppendNode(xmlDoc As XmlDocument, parentNode As XmlNode, nodeName As String, attribute As XmlNodeAttribute, innerXml As String) As XmlNode
            Dim xNode As XmlElement = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(xNode)
            xNode.InnerXml = innerXml
            If attribute IsNot Nothing Then
                Dim xmlNodeAttribute As XmlAttribute = xmlDoc.CreateAttribute(attribute.Name)
                xmlNodeAttribute.Value = attribute.Value
                xNode.Attributes.Append(xmlNodeAttribute)
            End If

            Return xNode
        End Function

        ''' <summary>
        ''' Es: <code>XmlAppendNode(xmlDoc, root, "PATH", {New XmlNodeAttribute("atto1", "valore1") , New XmlNodeAttribute("atto2", "valore2")}, "/UploadedFiles/Images/")</code>
        ''' </summary>
        Public Shared Function XmlAppendNode(xmlDoc As XmlDocument, parentNode As XmlNode, nodeName As String, attributes As List(Of XmlNodeAttribute), innerXml As String) As XmlNode
            Dim xNode As XmlElement = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(xNode)
            xNode.InnerXml = innerXml
            ' Attributes are appended in list order. When two share a name, Append drops the
            ' earlier one and the last value wins.
            If attributes IsNot Nothing Then
                For Each a In attributes
                    Dim xmlNodeAttribute As XmlAttribute = xmlDoc.CreateAttribute(a.Name)
                    xmlNodeAttribute.Value = a.Value
                    xNode.Attributes.Append(xmlNodeAttribute)
                Next
            End If

            Return xNode
        End Function

        Public Shared Sub XmlResponseToPage(xmlDoc As XmlDocument, addAccessControlAllowOrigin As Boolean)
            Dim bufferedResponse As HttpResponse = HttpContext.Current.Response
            bufferedResponse.Clear()
            bufferedResponse.ContentType = "text/xml"
            bufferedResponse.ContentEncoding = System.Text.Encoding.UTF8

            If addAccessControlAllowOrigin = True Then
                ' The case-insensitive check keeps a header already set under any casing and
                ' avoids adding a second one.
                If Not bufferedResponse.Headers.AllKeys.Contains("Access-Control-Allow-Origin", StringComparer.InvariantCultureIgnoreCase) Then
                    bufferedResponse.AddHeader("Access-Control-Allow-Origin", "*")
                End If
            End If

            xmlDoc.Save(bufferedResponse.Output)
            bufferedResponse.Flush()
            bufferedResponse.Close()
        End Sub

        ''' <summary>
        ''' Produces indented UTF-8 bytes and hands them to HTTP.ResponseBYTE with ".xml" appended,
        ''' so "report" is sent as "report.xml".
        ''' </summary>
        Public Shared Sub XmlResponseToDownload(xmlDoc As XmlDocument, fileName As String)
            Dim mstr As New System.IO.MemoryStream()
            Dim xtw As New System.Xml.XmlTextWriter(mstr, System.Text.Encoding.UTF8)
            xtw.Formatting = System.Xml.Formatting.Indented
            xmlDoc.WriteContentTo(xtw)
            ' Flushing the writer moves its buffered output into mstr before the bytes are copied
            ' out.
            xtw.Flush()
            mstr.Flush()
            mstr.Position = 0
            Dim fileContents As Byte() = mstr.ToArray()
            mstr.Close()
            HTTP.ResponseBYTE(fileContents, fileName & ".xml", HTTP.ResponseType.Application_XML, System.Text.Encoding.UTF8, True)
        End Sub

    End Class
#End Region

End Class
