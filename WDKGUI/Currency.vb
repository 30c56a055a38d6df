' Renders a web control that shows the exchange rate between two currency codes, USD and NIS by
' default. At render time it fetches a quote page over HTTP and cuts the rate out of the returned
' HTML. It writes the result HTML-encoded, and fetch errors appear as text in place of a rate.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

<ToolboxData("<{0}:currency runat=""server""></{0}:currency>")> Public Class Currency
    Inherits WebControl

    Private tmpSource As String = "USD"

    <Bindable(True), Category("Appearance"), DefaultValue("USD")> Property Source As String
        Get
            Return tmpSource
        End Get
        Set(value As String)
            tmpSource = value
        End Set
    End Property

    Private tmpTarget As String = "NIS"

    <Bindable(True), Category("Appearance"), DefaultValue("NIS")> Property Target As String
        Get
            Return tmpTarget
        End Get
        Set(value As String)
            tmpTarget = value
        End Set
    End Property

    Protected Overrides Sub Render(output As HtmlTextWriter)
        ' If either code is empty, nothing is rendered.
        If Source = "" Or Target = "" Then
            Exit Sub
        End If

        output.Write(HttpUtility.HtmlEncode(GetRates(Source, Target)))
    End Sub

    Private Function GetRates(FromCurrency As String, ToCurrency As String) As String
        Dim rates As String
        ' The marker is the pair symbol closing a link, e.g. USD and NIS give USDNIS=X</a>; the
        ' rate follows its last occurrence.
        Dim Marker As String = FromCurrency + ToCurrency + "=X</a>"
        rates = GetResponce("http://finance.yahoo.com/m5?a=1&s=" + FromCurrency + "&t=" + ToCurrency)
        ' A text without the pair marker, such as an error message, is shown as it is.
        If InStrRev(rates, Marker, -1, CompareMethod.Binary) = 0 Then Return rates
        ' Narrow in steps: keep what follows the last marker, then what precedes the last </b>,
        ' then what follows the last </th><td>, then what precedes the last </td>.
        rates = Mid(rates, InStrRev(rates, Marker, -1, CompareMethod.Binary) + Len(Marker))
        rates = Mid(rates, 1, InStrRev(rates, "</b>", -1, CompareMethod.Binary) - 1)
        rates = Mid(rates, InStrRev(rates, "</th><td>", -1, CompareMethod.Binary) + Len("</th><td>"))
        rates = Mid(rates, 1, InStrRev(rates, "</td>", -1, CompareMethod.Binary) - 1)

        Return rates
    End Function

    Private Function GetResponce(ByVal URL As String) As String
        ' Failures in open or send do not throw; the Err check below turns them into an error
        ' text.
        On Error Resume Next
        If URL = "" Then Exit Function
        Dim oFetch As New MSXML2.ServerXMLHTTP40
        oFetch.open("GET", URL)
        oFetch.send()
        If Err.Number Then
            Return "WDK:GUI.fetchurl Error: " & Err.Description
        End If
        Return oFetch.responseText
    End Function
End Class
