Imports System.Xml

Public Class XmlTests

    <Fact>
    Public Sub SetNodeValueSavesTheSelectedField()
        ' Works on a real temp file, because SetNodeValue is given a path and the result is read
        ' back from disk.
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "<settings><field><id>other</id><value>x</value></field><field><id>software_folder_path</id><value>old</value></field></settings>")
        ' True means a field matched and its value was written to the file.
        Assert.True(HelpersBrileVia.XML.SetNodeValue(file, "field[id='software_folder_path']", "/opt/app"))
        Assert.True(HelpersBrileVia.XML.SetNodeValue(file, "field[id='other']", "y"))
        Assert.False(HelpersBrileVia.XML.SetNodeValue(file, "field[id='none']", "z"))
        Dim doc As New XmlDocument()
        doc.Load(file)
        IO.File.Delete(file)
        ' Both earlier changes are read back from disk, so each call saved its own change.
        Assert.Equal("y", doc.SelectSingleNode("//field[id='other']/value").InnerText)
        Assert.Equal("/opt/app", doc.SelectSingleNode("//field[id='software_folder_path']/value").InnerText)
    End Sub

    <Fact>
    Public Sub MakeXPathReusesAndCreates()
        Dim doc As New XmlDocument()
        doc.LoadXml("<r><a><b>keep</b></a></r>")
        ' Leading and trailing slashes are ignored and the existing a and b are reused; only c is
        ' made, and it is returned empty.
        Dim c = HelpersBrileVia.XML.MakeXPath(doc, doc.DocumentElement, "/a/b/c/", "<x/>")
        Assert.Equal("c", c.Name)
        Assert.Equal("<r><a><b>keep<c /></b></a></r>", doc.OuterXml)
        ' A single new name is created under the root, with the content parsed into it as markup.
        HelpersBrileVia.XML.MakeXPath(doc, doc.DocumentElement, "n", "<x/>")
        Assert.Equal("<x />", doc.DocumentElement("n").InnerXml)
    End Sub

    <Fact>
    Public Sub ConvertsWithoutByteOrderMark()
        Dim doc = HelpersBrileVia.XML.XmlBuilder.XmlInitXmlDoc("r")
        ' The value is parsed as markup, so b becomes a child element rather than escaped text.
        HelpersBrileVia.XML.XmlBuilder.XmlAppendNode(doc, doc.DocumentElement, "a", "<b>1</b>")
        Dim bytes = HelpersBrileVia.XML.Converts.XmlDocToBytes(doc)
        ' &HEF is the first byte of the UTF-8 byte order mark, so the byte form keeps the mark,
        ' while the string form starts at the declaration.
        Assert.Equal(&HEF, CInt(bytes(0)))
        Dim text = HelpersBrileVia.XML.Converts.XmlDocToString(doc)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", text)
        ' XmlDocToString indents by two spaces; CRs are stripped so the line-end style doesn't
        ' matter.
        Assert.EndsWith("<r>" & vbLf & "  <a>" & vbLf & "    <b>1</b>" & vbLf & "  </a>" & vbLf & "</r>", text.Replace(vbCr, ""))
        ' IndentXML uses tabs and CRLF instead.
        Assert.EndsWith("<r>" & vbCrLf & vbTab & "<a>" & vbCrLf & vbTab & vbTab & "<b>1</b>" & vbCrLf & vbTab & "</a>" & vbCrLf & "</r>", HelpersBrileVia.XML.Converts.IndentXML(doc))
    End Sub

    <Fact>
    Public Sub BuilderMakesRootAndNodes()
        Dim doc = HelpersBrileVia.XML.XmlBuilder.XmlInitXmlDoc("root", New HelpersBrileVia.XML.XmlBuilder.XmlNodeAttribute("v", "1"))
        Dim root = doc.DocumentElement
        HelpersBrileVia.XML.XmlBuilder.XmlAppendNode(doc, root, "a", "t")
        ' An empty value gives a self-closing element.
        HelpersBrileVia.XML.XmlBuilder.XmlAppendNode(doc, root, "b", New HelpersBrileVia.XML.XmlBuilder.XmlNodeAttribute("k", "x"), "")
        HelpersBrileVia.XML.XmlBuilder.XmlAppendNode(doc, root, "c", New List(Of HelpersBrileVia.XML.XmlBuilder.XmlNodeAttribute) From {New HelpersBrileVia.XML.XmlBuilder.XmlNodeAttribute("p", "1"), New HelpersBrileVia.XML.XmlBuilder.XmlNodeAttribute("q", "2")}, "<d/>")
        Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><root v=""1""><a>t</a><b k=""x"" /><c p=""1"" q=""2""><d /></c></root>", doc.OuterXml)
        ' Unclosed markup in the value raises XmlException.
        Assert.Throws(Of XmlException)(Function() HelpersBrileVia.XML.XmlBuilder.XmlAppendNode(doc, root, "e", "<broken"))
    End Sub

End Class
