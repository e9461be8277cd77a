' Builds JavaScript snippets and puts them into the current ASP.NET page, either as literal script
' tags added to the page header or through ClientScript or ScriptManager registration. The header
' methods resolve "~/" paths to absolute ones, may append a query value, and wrap the URL with
' SetFileTag. Methods without a page argument cast HttpContext.Current.CurrentHandler to Page, so
' they need a request that a Page is handling. The SetInnerHTML overloads send
' GetInnerHtmlScript's output to startup registration, to ScriptManager, or to a RadAjaxManager's
' response scripts.
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Scripts

    Public Shared Function SetScriptTag(script As String) As String
        ' Placeholder {0} appears twice, so the body is framed by carriage returns and the script
        ' is indented by a tab.
        Return String.Format("<script type=""text/javascript"" language=""javascript"">{0}{1}{2}{0}</script>", vbCr, vbTab, script)
    End Function

    Public Shared Function SetFileTag(fileURL As String) As String

        ' An empty URL skips path resolution and still produces a tag with an empty src.
        If fileURL > "" Then
            If fileURL.StartsWith("~/") Then
                fileURL = VirtualPathUtility.ToAbsolute(fileURL)
            End If
        End If

        Return String.Format("{1}{2}<script type=""text/javascript"" language=""javascript"" src=""{0}""></script>", fileURL, vbCr, vbTab)

    End Function

    Public Shared Sub RegisterFileHeader(page As Page, fileUrl As String, appendTimestamp As Boolean)

        If fileUrl.StartsWith("~/") Then
            fileUrl = VirtualPathUtility.ToAbsolute(fileUrl)
        End If

        ' Ticks change on every call, so the browser sees a new URL each time: "/js/a.js" becomes
        ' "/js/a.js?638…", while "/js/a.js?v=2" gets "&" instead of "?".
        fileUrl = String.Format("{0}{1}", fileUrl, IIf(appendTimestamp, IIf(fileUrl.IndexOf("?") < 0, "?", "&") & Now.Ticks, ""))

        page.Header.Controls.Add(New Literal With {.Text = SetFileTag(fileUrl)})

    End Sub

    ''' <summary>
    ''' Same as the Boolean overload, but the caller supplies the query value. A fixed value lets
    ''' the browser cache the file until that value changes.
    ''' </summary>
    Public Shared Sub RegisterFileHeader(page As Page, fileUrl As String, timestamp As String)

        If fileUrl.StartsWith("~/") Then
            fileUrl = VirtualPathUtility.ToAbsolute(fileUrl)
        End If

        ' The separator is always added here, even when timestamp is empty.
        fileUrl = String.Format("{0}{1}", fileUrl, IIf(fileUrl.IndexOf("?") < 0, "?", "&") & timestamp)

        page.Header.Controls.Add(New Literal With {.Text = SetFileTag(fileUrl)})

    End Sub

    Public Shared Sub RegisterBlockHeader(script As String, Optional key As String = "")
        Dim page As Page = CType(HttpContext.Current.CurrentHandler, Page)
        If key = "" Then key = Common.NewGUID(8)
        ' Adding a Literal to the header puts the script straight into the rendered head. The key
        ' does not take part in this.
        page.Header.Controls.Add(New Literal With {.Text = SetScriptTag(script)})
    End Sub

    Public Shared Sub RegisterBlockHeader_WithoutScriptTAG(script As String, Optional key As String = "")
        Dim page As Page = CType(HttpContext.Current.CurrentHandler, Page)
        If key = "" Then key = Common.NewGUID(8)
        page.Header.Controls.Add(New Literal With {.Text = script})
    End Sub


    Public Shared Sub RegisterClientScriptBlock(ByVal script As String, Optional ByVal key As String = "")
        Dim page As Page = CType(HttpContext.Current.CurrentHandler, Page)
        If key = "" Then key = Common.NewGUID(8)
        ' The final True makes ASP.NET wrap the script in its own script tags. The page type and
        ' key together identify the block, so a repeated pair is registered only once.
        page.ClientScript.RegisterClientScriptBlock(page.GetType(), key, script, True)
    End Sub

    Public Shared Sub RegStartupScript(ByVal script As String, Optional ByVal key As String = "")
        Dim page As Page = CType(HttpContext.Current.CurrentHandler, Page)
        If key = "" Then key = Common.NewGUID(8)
        page.ClientScript.RegisterStartupScript(page.GetType(), key, script, True)
    End Sub

    Public Shared Sub RegStartupScript(ByVal script As String, ByVal usingScriptManager As Boolean, Optional ByVal key As String = "")
        Dim page As Page = CType(HttpContext.Current.CurrentHandler, Page)
        If key = "" Then key = Common.NewGUID(8)
        ' Through ScriptManager the script also reaches an UpdatePanel's partial postback.
        If usingScriptManager Then
            ScriptManager.RegisterStartupScript(page, page.GetType(), key, script, True)
        Else
            page.ClientScript.RegisterStartupScript(page.GetType(), key, script, True)
        End If
    End Sub

    Public Shared Sub SetInnerHTML(containerClientID As String, html As String, className As String, jQuery As Boolean, Optional timeOut As Integer = 0)
        RegStartupScript(GetInnerHtmlScript(containerClientID, html, className, jQuery, timeOut))
    End Sub

    ''' <summary>
    ''' The manager is late-bound as Object, so ResponseScripts is resolved at runtime. Nothing
    ''' falls back to normal startup registration.
    ''' </summary>
    Public Shared Sub SetInnerHTML(RadAjaxManager As Object, containerClientID As String, html As String, className As String, jQuery As Boolean, Optional timeOut As Integer = 0)
        If RadAjaxManager Is Nothing Then
            SetInnerHTML(containerClientID, html, className, jQuery, timeOut)
            Return
        End If
        RadAjaxManager.ResponseScripts.Add(GetInnerHtmlScript(containerClientID, html, className, jQuery, timeOut))
    End Sub

    Public Shared Sub SetInnerHTML(containerClientID As String, html As String, className As String, usingScriptManager As Boolean, jQuery As Boolean, Optional timeOut As Integer = 0)
        RegStartupScript(GetInnerHtmlScript(containerClientID, html, className, jQuery, timeOut), usingScriptManager)
    End Sub

    Public Shared Function GetInnerHtmlScript(containerClientID As String, html As String, className As String, jQuery As Boolean, Optional timeOut As Integer = 0) As String

        Dim script As New StringBuilder

        ' Encoding escapes quotes and line breaks, so the markup can sit inside the single-quoted
        ' JavaScript literals below.
        html = HttpUtility.JavaScriptStringEncode(html)

        If jQuery Then
            script.Append(" $(document).ready(function() {")
            script.AppendFormat(" $('#{0}').addClass('{1}');", containerClientID, className)
            script.AppendFormat(" $('#{0}').html('{1}');", containerClientID, html)
            ' The timeout is in seconds and is converted to milliseconds, so 5 becomes 5000. The
            ' timer clears the content and removes the class.
            If timeOut > 0 Then
                script.AppendFormat(" window.setTimeout(""$('#{0}').html(''); $('#{0}').removeClass('{1}');"", {2})", containerClientID, className, timeOut * 1000)
            End If
            script.Append(" });")
        Else
            script.AppendFormat("document.getElementById('{0}').className = '{1}';", containerClientID, className)
            script.AppendFormat("document.getElementById('{0}').innerHTML = '{1}';", containerClientID, html)
            If timeOut > 0 Then
                script.Append("window.setTimeout(function() {")
                script.AppendFormat("   document.getElementById('{0}').className = '';", containerClientID)
                script.AppendFormat("   document.getElementById('{0}').innerHTML = '&nbsp;';", containerClientID)
                ' Doubled braces produce a literal "}" in AppendFormat, which closes the anonymous
                ' function before the delay argument.
                script.AppendFormat(" }}, {0} );", timeOut * 1000)
            End If
        End If

        Return script.ToString()

    End Function


End Class
