Imports System.Net.Http
Imports Xunit

' Starts the site with the README's start command, and stops it after the tests.
Public Class Host
    Implements IDisposable
    ''' <summary>
    ''' Runs the start script from the folder four levels above the test binaries' directory.
    ''' UseShellExecute is off, so Start is the bash process itself, and Dispose later kills it by
    ''' its Id.
    ''' </summary>
    ReadOnly Start As Process = Process.Start(New ProcessStartInfo("bash", "start") With {.WorkingDirectory = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."), .UseShellExecute = False})
    ''' <summary>
    ''' The tests' relative paths, such as "Default.aspx", resolve against port 8080 on the loopback
    ''' address.
    ''' </summary>
    Public ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Sub New()
        ' Polls Default.aspx once a second for up to 300 tries, about five minutes. Connection
        ' errors while the site starts are swallowed. If it never answers, the constructor still
        ' returns, and the tests fail on their own requests.
        For tries = 1 To 300
            Try
                If Client.GetAsync("Default.aspx").Result.IsSuccessStatusCode Then Return
            Catch
            End Try
            Threading.Thread.Sleep(1000)
        Next
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' Waits for kill itself to finish, then for the start process to exit, so the fixture ends
        ' only after bash has gone.
        Process.Start("kill", Start.Id.ToString()).WaitForExit()
        Start.WaitForExit()
    End Sub
End Class

''' <summary>
''' IClassFixture makes xUnit build one Host for all tests in this class, so the site is started
''' once.
''' </summary>
Public Class HostTests
    Implements IClassFixture(Of Host)
    ReadOnly Client As HttpClient

    Sub New(host As Host)
        Client = host.Client
    End Sub

    <Fact> Sub SamplePageCallsEachHelper()
        Dim answer = Client.GetAsync("sample.xmld?name=ann&x=1").Result
        Dim first = answer.Content.ReadAsStringAsync().Result
        Assert.Equal("no-cache", answer.Headers.Pragma.First().Name)
        Assert.True(answer.Headers.CacheControl.NoCache)
        For Each expected In {"<h1>Sample page</h1>", "version: 1.0.0.0", "name: ann", "query: name=ann&amp;x=1", "method: GET", "name in session: ann",
                          "<a href=""sample.xmld"" title=""Sample page"" target=""_self"">Sample page</a>"}
            Assert.Contains(expected, first)
        Next
        ' This request sends no name. It still finds "ann" because HttpClient's default handler
        ' keeps cookies, so the session from the first request carries over.
        Dim second = Client.GetStringAsync("sample.xmld").Result
        Assert.Contains("name in session: ann", second)
        ' The first "session: " match in the first page must appear unchanged in the second,
        ' showing that both requests shared a session.
        Assert.Contains(Text.RegularExpressions.Regex.Match(first, "session: \w+").Value, second)
    End Sub

    <Fact> Sub StylesheetByHttpAndMissingPage()
        Assert.Contains("<h1>Stylesheet by http</h1>", Client.GetStringAsync("remote.xmld?name=ann").Result)
        Dim answer = Client.GetAsync("none.xmld").Result
        Assert.Equal(404, CInt(answer.StatusCode))
        Assert.Contains("Page not found", answer.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact> Sub DefaultPageShowsTheControls()
        Dim page = Client.GetStringAsync("Default.aspx").Result
        For Each expected In {"Welcome. Registered: False", "USD to NIS: 4<", "EUR to GBP: 0.625<", "Unknown code: WDK:GUI.fetchurl Error: ", "No code: <"}
            Assert.Contains(expected, page)
        Next
    End Sub
End Class
