' Stand-in for the rates page that Currency.vb requests (http://finance.yahoo.com/m5?a=1&s=SRC&t=TGT),
' which can't be reached here. The site's web.config sends its outgoing HTTP to this program as a
' proxy on port 8081; it answers with the rate of s to t computed from the table below, in a page
' of the shape that Currency.GetRates cuts.
Module Program
    ReadOnly Rates As New Dictionary(Of String, Decimal) From {{"USD", 1D}, {"NIS", 4D}, {"EUR", 0.8D}, {"GBP", 0.5D}}

    Sub Main()
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://*:8081/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim source = context.Request.QueryString("s"), target = context.Request.QueryString("t")
            If Rates.ContainsKey(source) And Rates.ContainsKey(target) Then
                Dim page = Text.Encoding.UTF8.GetBytes("<table><tr><td><a>" & source & target & "=X</a></td><th>" & source & " to " & target &
                    "</th><td>" & (Rates(target) / Rates(source)).ToString(Globalization.CultureInfo.InvariantCulture) & "</td></tr></table><b>" & target & "</b>")
                context.Response.OutputStream.Write(page, 0, page.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
