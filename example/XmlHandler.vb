''' <summary>
''' The example's XML answers, xml.ashx: do=page (cors=1 adds the CORS header), do=download (file
''' names the download) or do=response, each with the query's name in a node.
''' </summary>
Public Class XmlHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim query = context.Request.QueryString
        Dim name As String = HttpUtility.HtmlEncode(query("name"))
        If query("do") = "response" Then
            Dim response As New XML.XMLResponse With {.RootNodeName = "example", .SubRootNodeName = "items",
                .Nodes = New List(Of XML.XMLResponse.Node) From {New XML.XMLResponse.Node("name", name)}}
            response.ResponseToPage()
            Return
        End If
        Dim doc = XML.XmlBuilder.XmlInitXmlDoc("example")
        XML.XmlBuilder.XmlAppendNode(doc, doc.DocumentElement, "name", name)
        If query("do") = "download" Then
            XML.XmlBuilder.XmlResponseToDownload(doc, query("file"))
        Else
            XML.XmlBuilder.XmlResponseToPage(doc, query("cors") = "1")
        End If
    End Sub

End Class
