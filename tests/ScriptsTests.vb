''' <summary>
''' Checks the Scripts helpers that build text without a page: the script and file tags, and the
''' innerHTML script in its plain, timed and jQuery forms.
''' </summary>
Public Class ScriptsTests

    <Fact>
    Public Sub TagsWrapScriptAndLeaveOtherUrls()
        Assert.Equal("<script type=""text/javascript"" language=""javascript"">" & vbCr & vbTab & "f();" & vbCr & "</script>", Scripts.SetScriptTag("f();"))
        Assert.EndsWith("src=""/js/a.js?v=1""></script>", Scripts.SetFileTag("/js/a.js?v=1"))
        Assert.EndsWith("src=""""></script>", Scripts.SetFileTag(Nothing))
    End Sub

    <Fact>
    Public Sub InnerHtmlScriptPlainAndJQuery()
        Dim plain = Scripts.GetInnerHtmlScript("msg", "it's <b>", "ok", False, 5)
        Assert.Contains("document.getElementById('msg').innerHTML = 'it\u0027s \u003cb\u003e';", plain)
        Assert.Contains("}, 5000 );", plain)
        Dim jq = Scripts.GetInnerHtmlScript("msg", "hi", "ok", True)
        Assert.Equal(" $(document).ready(function() { $('#msg').addClass('ok'); $('#msg').html('hi'); });", jq)
    End Sub

End Class
