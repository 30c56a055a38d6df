Imports System.IO
Imports Xunit

Public Class Tests
    ''' <summary>
    ''' xUnit creates a new Tests instance for each test, so each test writes into its own fresh
    ''' random temp folder.
    ''' </summary>
    ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ' Writes the page to the folder and serves it as the handler does.
    Function Process(page As String) As String
        ' The page goes into the same folder as the stylesheets, which is why the relative href
        ' 't.xsl' can be found.
        Dim name = Path.Combine(Folder, Path.GetRandomFileName())
        File.WriteAllText(name, page)
        Return New xmldplg.XMLDEngine().ProcessXMLD(name)
    End Function

    Sub New()
        ' t.xsl prints the root p element's text in brackets. bad.xsl holds the unparsable XPath
        ' "(", so it fails only when the transform compiles it.
        File.WriteAllText(Path.Combine(Folder, "t.xsl"), "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='text'/><xsl:template match='/'>[<xsl:value-of select='p'/>]</xsl:template></xsl:stylesheet>")
        File.WriteAllText(Path.Combine(Folder, "bad.xsl"), "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:template match='/'><xsl:value-of select='('/></xsl:template></xsl:stylesheet>")
    End Sub

    <Fact> Sub StylesheetTransformsThePage()
        ' The href may be an absolute path, and the type attribute is optional.
        Assert.Equal("[given]", Process("<?xml-stylesheet href='" & Path.Combine(Folder, "t.xsl") & "'?><p>given</p>"))
        Assert.Equal("[relative]", Process("<?xml-stylesheet type='text/xsl' href='t.xsl'?><p>relative</p>"))
    End Sub

    <Fact> Sub FailuresAreReportedAsText()
        ' The unclosed p element makes the page fail to parse. That failure comes back as text
        ' rather than an exception.
        Assert.StartsWith("Error: ", Process("<?xml-stylesheet href='t.xsl'?><p>"))
        Assert.Equal("Error: xml-stylesheet is not specified", Process("<p/>"))
        Assert.Equal("Error: xml-stylesheet HREF value is not specified", Process("<?xml-stylesheet type='text/xsl'?><p/>"))
        Assert.Equal("Error: xml-stylesheet HREF location is not found", Process("<?xml-stylesheet href='none.xsl'?><p/>"))
        Assert.StartsWith("Error: ", Process("<?xml-stylesheet href='bad.xsl'?><p/>"))
    End Sub

    <Fact> Sub ButtonRendersItsTextAndTheLicence()
        Dim text As New StringWriter
        Dim button As New WDKGUI.Button With {.Text = "Go. "}
        button.RenderControl(New Web.UI.HtmlTextWriter(text))
        Assert.Equal("Go. Registered: False", text.ToString())
    End Sub
End Class
