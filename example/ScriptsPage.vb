Imports System.Web.UI
Imports System.Web.UI.HtmlControls

''' <summary>
''' The example page, scripts.aspx: calls each Scripts job once with the message in the query's msg,
''' and shows the geo-IP lookup of the query's ip.
''' </summary>
Public Class ScriptsPage
    Inherits Page

    ''' <summary>
    ''' Builds the page in code: a head where the header registrations land, and a form holding a
    ''' ScriptManager, the four divs that the SetInnerHTML calls in OnLoad fill, and the geo-IP
    ''' line.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbLf & "<html>"))
        Controls.Add(New HtmlHead)
        Controls.Add(New LiteralControl("<body>"))
        Dim form As New HtmlForm With {.ID = "form1"}
        form.Controls.Add(New ScriptManager)
        form.Controls.Add(New LiteralControl("<div id=""plain""></div><div id=""sm1""></div><div id=""sm2""></div><div id=""rad""></div>"))
        ' The lookup runs on every request with a 5000 ms timeout; when no HTTP answer comes back,
        ' its status reads 0.
        Dim geo = wsGeoIP.FreeGeoIP.GetGeoIpInfo(Request.QueryString("ip"), 5000)
        ' Only the city and country are HTML-encoded; the status and coordinates go in as they are
        ' formatted.
        form.Controls.Add(New LiteralControl(String.Format("<p id=""geo"">{0}: {1}, {2}, {3} ({4})</p>", geo.HttpRequestStatusCode, HttpUtility.HtmlEncode(geo.City), HttpUtility.HtmlEncode(geo.CountryName), geo.Latitude, geo.Longitude)))
        Controls.Add(form)
        Controls.Add(New LiteralControl("</body></html>"))
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Dim msg As String = Request.QueryString("msg")
        ' True adds a numeric query to the file's URL, and the tilde becomes the site root.
        Scripts.RegisterFileHeader(Me, "~/js/example.js", True)
        ' Appends t= and the raw message after the existing ?v=2 with &, so msg=It's here gives
        ' ?v=2&t=It's here.
        Scripts.RegisterFileHeader(Me, "~/js/example.js?v=2", "t=" & msg)
        Scripts.RegisterBlockHeader("var headerBlock = '" & HttpUtility.JavaScriptStringEncode(msg) & "';")
        Scripts.RegisterBlockHeader_WithoutScriptTAG("<meta name=""message"" content=""" & HttpUtility.HtmlAttributeEncode(msg) & """>")
        Scripts.RegisterClientScriptBlock("var clientBlock = 1;")
        Scripts.RegStartupScript("var startup = 1;")
        Scripts.RegStartupScript("var startupManager = 1;", True)
        Scripts.SetInnerHTML("plain", msg, "info", False)
        Scripts.SetInnerHTML("sm1", msg, "info", True, False)
        ' The extra 5 resets the div to &nbsp; after 5000 ms.
        Scripts.SetInnerHTML("sm2", msg, "info", True, False, 5)
        Scripts.SetInnerHTML(Nothing, "rad", msg, "info", False)
    End Sub

End Class
