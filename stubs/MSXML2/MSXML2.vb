' Stand-in for MSXML 4.0, a Windows COM library that can't be had here: only the members that
' Currency.vb and XMLDEngine.vb call, handing the work on to System.Xml and System.Net. As in
' MSXML, load and loadXML do not throw but set parsed and parseError.reason.
Imports System.Xml

Public Class XMLHTTP40
    Private Request As Net.WebRequest
    Private Response As Byte()

    Public Sub open(method As String, url As String)
        Request = Net.WebRequest.Create(url)
        Request.Method = method
    End Sub

    Public Sub send(Optional body As Object = Nothing)
        Dim buffer As New IO.MemoryStream
        Using answer = Request.GetResponse()
            answer.GetResponseStream().CopyTo(buffer)
        End Using
        Response = buffer.ToArray()
    End Sub

    Public ReadOnly Property responseText As String
        Get
            Return Text.Encoding.UTF8.GetString(Response)
        End Get
    End Property

    Public ReadOnly Property responseStream As IO.Stream
        Get
            Return New IO.MemoryStream(Response)
        End Get
    End Property
End Class

Public Class ServerXMLHTTP40
    Inherits XMLHTTP40
End Class

Public Class IXMLDOMParseError
    Public reason As String
End Class

Public Class IXMLDOMNode
    Friend Node As XmlNode

    ' A processing instruction's text is its data.
    Public ReadOnly Property text As String
        Get
            Return Node.InnerText
        End Get
    End Property
End Class

Public Class IXMLDOMElement
    Inherits IXMLDOMNode

    ' An absent attribute gives "".
    Public Function getAttribute(name As String) As String
        Return CType(Node, XmlElement).GetAttribute(name)
    End Function
End Class

Public Class DOMDocument40
    Friend Document As New XmlDocument
    Public parsed As Boolean
    Public parseError As New IXMLDOMParseError

    ' source is a path or a stream.
    Public Function load(source As Object) As Boolean
        Return Parse(Sub() Document.Load(source))
    End Function

    Public Function loadXML(xml As String) As Boolean
        Return Parse(Sub() Document.LoadXml(xml))
    End Function

    Private Function Parse(read As Action) As Boolean
        Try
            read()
            parsed = True
        Catch e As Exception
            parseError.reason = e.Message
            parsed = False
        End Try
        Return parsed
    End Function

    Public Function selectSingleNode(query As String) As IXMLDOMNode
        Dim found = Document.SelectSingleNode(query)
        If found Is Nothing Then Return Nothing
        selectSingleNode = If(TypeOf found Is XmlElement, New IXMLDOMElement, New IXMLDOMNode)
        selectSingleNode.Node = found
    End Function

    Public ReadOnly Property documentElement As IXMLDOMElement
        Get
            Return New IXMLDOMElement With {.Node = Document.DocumentElement}
        End Get
    End Property
End Class

Public Class FreeThreadedDOMDocument40
    Inherits DOMDocument40
End Class

Public Class XSLTemplate40
    Public stylesheet As IXMLDOMNode

    Public Function createProcessor() As IXSLProcessor
        Return New IXSLProcessor With {.Template = stylesheet}
    End Function
End Class

Public Class IXSLProcessor
    Friend Template As IXMLDOMNode
    Private ReadOnly Arguments As New Xsl.XsltArgumentList
    Public input As DOMDocument40
    Public output As String

    ' The object's public methods become the namespace's functions.
    Public Sub addObject(obj As Object, namespaceURI As String)
        Arguments.AddExtensionObject(namespaceURI, obj)
    End Sub

    ' The stylesheet is compiled here, so a faulty one fails the transform.
    Public Sub transform()
        Dim transformer As New Xsl.XslCompiledTransform
        transformer.Load(Template.Node)
        Dim result As New IO.StringWriter
        transformer.Transform(input.Document, Arguments, result)
        output = result.ToString()
    End Sub
End Class
