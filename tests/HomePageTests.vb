' Serves the site with the README's start command, and stops it with all its children at the end.
Public Class Site
    Implements IDisposable
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Field initializers run before the constructor body, so the server is already starting when
    ''' polling begins.
    ''' </summary>
    Private ReadOnly server As Process = Process.Start("bash", Path.Combine(Root, "serve.sh"))

    ''' <summary>
    ''' Polls once a second for at most 180 tries. Refused connections during startup are swallowed,
    ''' and if the site never answers the constructor still returns and the tests fail on their own
    ''' requests.
    ''' </summary>
    Public Sub New()
        For i = 1 To 180
            Threading.Thread.Sleep(1000)
            Try
                If HomePageTests.Visit("?mobile=1").IsSuccessStatusCode Then Return
            Catch ex As HttpRequestException
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing True kills the whole process tree, not just bash, so the server that serve.sh
        ' spawned is stopped too.
        server.Kill(True)
    End Sub
End Class

Public Class HomePageTests
    Implements IClassFixture(Of Site)
    Const Desktop = "Mozilla/5.0 (X11; Linux x86_64; rv:120.0) Gecko/20100101 Firefox/120.0"
    Const ErrorPage = "/Errors/Default.aspx"
    Shared ReadOnly Log As String = Path.Combine(Site.Root, "src/App_Data/AdImpressions.csv")
    ''' <summary>
    ''' Redirects are not followed, so tests can read 302 Location headers. Because the base path
    ''' has no trailing slash, "?mobile=1" resolves to michhome.aspx?mobile=1 and "" to the page
    ''' itself.
    ''' </summary>
    Shared ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/michhome.aspx")}

    Friend Shared Function Visit(query As String, Optional agent As String = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Get, query)
        ' Without validation, odd agents such as the BlackBerry one are sent verbatim. Nothing
        ' sends no User-Agent header at all.
        If agent IsNot Nothing Then request.Headers.TryAddWithoutValidation("User-Agent", agent)
        Return Client.Send(request)
    End Function

    Shared Function Lines() As String()
        ' A missing log counts as zero lines.
        Return If(File.Exists(Log), File.ReadAllLines(Log), {})
    End Function

    ' Posts the banner back with the hidden fields of the page, as a browser does.
    Shared Function ClickBanner() As HttpResponseMessage
        Dim page = Visit("?mobile=1").Content.ReadAsStringAsync().Result
        ' Collects the __-prefixed hidden fields such as __VIEWSTATE, relying on name, id, value
        ' attribute order.
        Dim fields = Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        ' An image button click is posted as its name with .x and .y coordinates.
        fields("btnTrackAd.x") = "5"
        fields("btnTrackAd.y") = "5"
        Return Client.PostAsync("?mobile=1", New FormUrlEncodedContent(fields)).Result
    End Function

    <Theory, InlineData(Desktop), InlineData(Nothing)>
    Sub DesktopVisitShowsThePageAndRecordsAnImpression(agent As String)
        Dim before = Lines().Length
        Dim response = Visit("", agent)
        Dim page = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode)
        Assert.Matches("<title>\s*Garromex - Home Page\s*</title>", page)
        Assert.Contains("src=""ObsaliaReview256x163.jpg""", page)
        Assert.Equal(before + 1, Lines().Length)
        Assert.Contains("michhome.aspx,ObsaliaReview256x163.jpg,1,0,", Lines().Last())
    End Sub

    <Theory, InlineData("BlackBerry9700/5.0.0.351 Profile/MIDP-2.1"), InlineData("Mozilla/5.0 (iPhone; CPU iPhone OS 17_0 like Mac OS X) Mobile/15E148")>
    Sub PhoneVisitGoesToTheMobileLoginUnrecorded(agent As String)
        Dim before = Lines().Length
        ' Phones get a redirect, and the impression count stays unchanged.
        Assert.Equal("/mobile/obsalia/login.aspx", Visit("", agent).Headers.Location.OriginalString)
        Assert.Equal(before, Lines().Length)
    End Sub

    <Fact>
    Sub MobileQueryShowsThePageUnrecorded()
        Dim before = Lines().Length
        ' An empty mobile value with an iPhone agent still serves the page itself.
        Assert.Contains("btnTrackAd", Visit("?mobile=", "iPhone").Content.ReadAsStringAsync().Result)
        Assert.Equal(before, Lines().Length)
    End Sub

    <Fact>
    Sub BannerClickIsRecordedAndGoesToTheReviews()
        Assert.Equal("http://www.tirereviews.example/tirereviews", ClickBanner().Headers.Location.ToString())
        ' Clicks are recorded as impressions 0, clicks 1.
        Assert.Contains(",0,1,", Lines().Last())
    End Sub

    <Fact>
    Sub UnwritableLogSendsVisitsAndClicksToTheErrorPage()
        If File.Exists(Log) Then File.Move(Log, Log & ".bak")
        ' A directory at the log path makes appending fail. The finally block restores the
        ' original file, and Directory.Delete succeeds only while the directory is empty.
        Directory.CreateDirectory(Log)
        Try
            Assert.Equal(ErrorPage, Visit("", Desktop).Headers.Location.OriginalString)
            Assert.Equal(ErrorPage, ClickBanner().Headers.Location.OriginalString)
            Assert.True(Client.GetAsync(ErrorPage).Result.IsSuccessStatusCode)
        Finally
            Directory.Delete(Log)
            If File.Exists(Log & ".bak") Then File.Move(Log & ".bak", Log)
        End Try
    End Sub
End Class
