Imports System.Net

''' <summary>
''' The jobs that run in a page, read from the example site's answers.
''' </summary>
<Collection("site")>
Public Class SiteTests
    Private ReadOnly site As SiteFixture
    Private ReadOnly head As String, body As String

    ''' <summary>
    ''' xunit builds a new instance for each test, so each test fetches the page again; msg decodes
    ''' to It's here.
    ''' </summary>
    Public Sub New(site As SiteFixture)
        Me.site = site
        Dim page = site.FetchText("/scripts.aspx?msg=It%27s%20here&ip=198.51.100.7")
        ' head holds everything before </head> and body the rest, so header registrations are
        ' looked for only in head.
        head = page.Substring(0, page.IndexOf("</head>"))
        body = page.Substring(head.Length)
    End Sub

    <Fact>
    Public Sub FileHeadersTurnTildeUrlsAbsoluteWithTimestamps()
        Assert.Matches("src=""/js/example\.js\?\d+""", head)
        Assert.Contains("src=""/js/example.js?v=2&t=It's here""", head)
    End Sub

    <Fact>
    Public Sub BlockHeadersGoToTheHead()
        Assert.Contains("<script type=""text/javascript"" language=""javascript"">" & vbCr & vbTab & "var headerBlock = 'It\u0027s here';" & vbCr & "</script>", head)
        Assert.Contains("<meta name=""message"" content=""It&#39;s here"">", head)
    End Sub

    <Fact>
    Public Sub ClientScriptsAreAllRegistered()
        Assert.Contains("var clientBlock = 1;", body)
        Assert.Contains("var startup = 1;", body)
        Assert.Contains("var startupManager = 1;", body)
    End Sub

    <Fact>
    Public Sub SetInnerHtmlReachesThePageInEachForm()
        ' Covers all four calls in ScriptsPage.OnLoad, including the one that passes Nothing as
        ' the manager.
        For Each id In {"plain", "sm1", "sm2", "rad"}
            Assert.Contains("document.getElementById('" & id & "').innerHTML = 'It\u0027s here';", body)
        Next
        ' Only sm2 was given 5 seconds, so only its div is reset to &nbsp; after 5000 ms.
        Assert.Contains("document.getElementById('sm2').innerHTML = '&nbsp;'; }, 5000 );", body)
    End Sub

    <Fact>
    Public Sub SetInnerHtmlHandsTheScriptToACallersManager()
        Dim manager As New FakeAjaxManager
        ' Given a manager object, SetInnerHTML puts the script into its ResponseScripts, once,
        ' exactly as GetInnerHtmlScript builds it for the same arguments.
        Scripts.SetInnerHTML(manager, "box", "hi", "c", True)
        Assert.Equal(Scripts.GetInnerHtmlScript("box", "hi", "c", True), Assert.Single(manager.ResponseScripts))
    End Sub

    Public Class FakeAjaxManager
        Public ReadOnly ResponseScripts As New List(Of String)
    End Class

    <Fact>
    Public Sub PageShowsTheGeoLookupThroughTheStandIn()
        Assert.Contains("<p id=""geo"">OK: San Francisco, United States, 37.7749 (-122.4194)</p>", body)
    End Sub

    <Fact>
    Public Sub XmlResponseToPageWithAndWithoutCors()
        ' A%26B decodes to A&B, and cors=1 makes the handler add Access-Control-Allow-Origin: *.
        Using response = site.Fetch("/xml.ashx?do=page&cors=1&name=A%26B")
            Assert.Equal("*", response.Headers("Access-Control-Allow-Origin"))
            Assert.StartsWith("text/xml", response.ContentType)
        End Using
        Using response = site.Fetch("/xml.ashx?do=page&name=x")
            Assert.Null(response.Headers("Access-Control-Allow-Origin"))
        End Using
        ' The handler HTML-encodes A&B to A&amp;B, and XmlAppendNode parses that as markup, so a
        ' single escaped & remains; CRs are dropped so the line-end style doesn't matter.
        Assert.EndsWith("<example>" & vbLf & "  <name>A&amp;B</name>" & vbLf & "</example>", site.FetchText("/xml.ashx?do=page&name=A%26B").Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub XmlResponseToDownloadIsAnAttachment()
        Using response = site.Fetch("/xml.ashx?do=download&file=report&name=y")
            Assert.StartsWith("application/xml", response.ContentType)
            ' file=report is sent as report.xml in an attachment header.
            Assert.Equal("attachment; filename=report.xml", response.Headers("Content-Disposition"))
        End Using
        Assert.Contains("<name>y</name>", site.FetchText("/xml.ashx?do=download&file=report&name=y"))
    End Sub

    <Fact>
    Public Sub XmlResponseSendsRootSubRootAndNodes()
        ' Whitespace is removed so that only the nesting is compared: the root, then the sub-root,
        ' then the nodes.
        Dim text = site.FetchText("/xml.ashx?do=response&name=z").Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "")
        Assert.EndsWith("<example><items><name>z</name></items></example>", text)
    End Sub

End Class
