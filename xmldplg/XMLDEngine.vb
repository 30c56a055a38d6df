' Serves a requested file as XML transformed by the stylesheet that its xml-stylesheet instruction
' names, and writes the result straight to the response. ProcessRequest answers 404 when the file
' is missing. Otherwise it gives the request context to the shared ASPObjects instance, turns off
' buffering and caching, and then calls ProcessXMLD. ProcessXMLD parses the file, reads the
' stylesheet href, and loads the stylesheet from disk or over HTTP. It then hands the ASPObjects
' instance to the XSLT processor under the namespace urn:wdk-xmld, so the stylesheet can call its
' methods.
Imports System.Web
Imports MSXML2

Public Class XMLDEngine
    Implements IHttpHandler, SessionState.IRequiresSessionState

    ''' <summary>
    ''' Passed to stylesheets as an extension object, and its Context must be set before ProcessXMLD
    ''' runs, which ProcessRequest does.
    ''' </summary>
    Public xmld As New ASPObjects
    Public Class ASPObjects
        Public Context As HttpContext

        Public Function version() As String
            Return Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString()
        End Function
        Public Function querystring(Optional ByVal Key As String = "") As String
            If Key = "" Then
                Return Context.Request.ServerVariables("QUERY_STRING")
            Else
                ' Prefixing "&" makes a key match only at the start of a pair, so asking for "id"
                ' does not match "pid=3", and a key that is absent yields "" instead of Nothing.
                If InStrRev("&" & Context.Request.ServerVariables("QUERY_STRING"), "&" & Key & "=") > 0 Then
                    Return Context.Request.QueryString(Key)
                Else
                    Return ""
                End If
            End If
        End Function
        Public Function servervariables(ByVal Key As String)
            Return Context.Request.ServerVariables(Key)
        End Function
        Public Function getssession(ByVal Key As String)
            Return Context.Session.Item(Key)
        End Function
        Public Function setsession(ByVal Key As String, ByVal Value As String)
            Context.Session.Item(Key) = Value
            ' Returns an empty string, so a call from a stylesheet adds nothing visible to the
            ' output.
            Return ""
        End Function
        Public Function sessionid() As String
            Return Context.Session.SessionID
        End Function

        Public Function href(ByVal Title As String, ByVal URL As String, Optional ByVal Target As String = "_self")
            ' Every value is HTML-encoded, and the title is used both as the title attribute and
            ' as the link text.
            Return "<a href=""" & HttpUtility.HtmlEncode(URL) & """ title=""" & HttpUtility.HtmlEncode(Title) & """ target=""" & HttpUtility.HtmlEncode(Target) & """>" & HttpUtility.HtmlEncode(Title) & "</a>"
        End Function
    End Class

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If IO.File.Exists(context.Request.PhysicalPath) = False Then
            context.Response.StatusCode = 404
            context.Response.Write("<html>")
            context.Response.Write("<head><title>Page not found</title></head>")
            context.Response.Write("<body bgcolor=""#FFFFFF"">")
            context.Response.Write("<h3>Page not found</h3>")
            context.Response.Write("</body>")
            Return
        End If

        xmld.Context = context

        context.Response.Clear()
        context.Response.Buffer = False
        context.Response.BufferOutput = False
        ' An immediate expiry plus no-cache headers keep browsers and proxies from reusing a
        ' transformed page.
        context.Response.Expires = 0
        context.Response.ExpiresAbsolute = Now()
        context.Response.AddHeader("pragma", "no-cache")
        context.Response.AddHeader("cache-control", "private")
        context.Response.CacheControl = "no-cache"

        context.Response.Write(ProcessXMLD(context.Request.PhysicalPath))
    End Sub


    Public Function ProcessXMLD(ByVal FileName As String) As String
        ' With On Error Resume Next a failing call does not throw; execution continues, and the
        ' later Err checks report the failure.
        On Error Resume Next
        Dim Xml As New DOMDocument40
        Xml.load(FileName)
        If Xml.parsed = False Then
            Return "Error: " & Xml.parseError.reason
        End If

        Dim xsl As IXMLDOMNode
        xsl = Xml.selectSingleNode("//processing-instruction('xml-stylesheet')")
        If xsl Is Nothing Then
            Return "Error: xml-stylesheet is not specified"
        End If

        Dim content As String
        ' Wrapping the instruction text, such as href="t.xsl" type="text/xsl", in a dummy element
        ' lets its pseudo-attributes be read as real XML attributes.
        content = "<proc " & xsl.text & "/>"
        Dim Prs As New DOMDocument40
        Prs.loadXML(content)

        Dim HRef As IXMLDOMElement
        Dim temp As String = ""
        HRef = Prs.selectSingleNode("//proc")
        temp = HRef.getAttribute("href")
        If temp = "" Then
            Return "Error: xml-stylesheet HREF value is not specified"
        End If

        Dim Xsd As New FreeThreadedDOMDocument40
        ' A local href is tried as given first, then relative to the XML file's folder: for
        ' C:\site\a.xml and href t.xsl the second try is C:\site\t.xsl.
        If LCase(temp).StartsWith("http://") = False Then
            If IO.File.Exists(temp) = False Then
                temp = IO.Path.GetDirectoryName(FileName) & "\" & temp
                If IO.File.Exists(temp) = False Then
                    Return "Error: xml-stylesheet HREF location is not found"
                End If
            End If
            Xsd.load(temp)
        Else
            Dim Xmla As New XMLHTTP40
            Dim guid As String = CreateObject("scriptlet.typelib").Guid
            If InStrRev(temp, "?") Then
                temp = temp & "&" & guid
            Else
                temp = temp & "?" & guid
            End If
            Xmla.open("GET", temp)
            Xmla.send("")
            Xsd.load(Xmla.responseStream)
        End If
        ' Err still holds any error raised earlier in this function, so failures in parsing the
        ' instruction or loading the stylesheet surface here.
        If Err.Number Then
            Return Err.Description & "<br/>" & Xsd.parseError.reason
        End If

        Dim Xpr As New XSLTemplate40
        Xpr.stylesheet = Xsd.documentElement
        Dim Pr As IXSLProcessor
        Pr = Xpr.createProcessor
        ' Stylesheet calls whose prefix is bound to urn:wdk-xmld, such as querystring('id'), run
        ' on the ASPObjects methods.
        Pr.addObject(xmld, "urn:wdk-xmld")
        Pr.input = Xml
        Pr.transform()
        If Err.Number Then
            Return "Error: " & Err.Description & " (" & Err.Source & ")"
        End If
        Return Pr.output

    End Function

    ''' <summary>
    ''' False makes ASP.NET use a new handler for each request, so the xmld field and its Context
    ''' are not shared between concurrent requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
