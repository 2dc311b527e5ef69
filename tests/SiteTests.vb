Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Starts the site with the README's start command and stops it when the tests are done.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The start script runs when the fixture is built, from a path four levels above the test
    ''' run's working directory.
    ''' </summary>
    Public ReadOnly Start As Process = Process.Start("bash", Path.GetFullPath("../../../../start"))
    ''' <summary>
    ''' Redirects are not followed, so ChoosingAShopRedirectsToItsParts can see the 302 and its
    ''' Location header.
    ''' </summary>
    Public ReadOnly Http As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {
        .BaseAddress = New Uri("http://127.0.0.1:8080/"), .Timeout = TimeSpan.FromMinutes(2)}

    Public Sub New()
        ' Polls Default.aspx about once a second, up to 120 times; a refused connection surfaces
        ' from .Result as an AggregateException and, like a non-success status, leads to another
        ' try.
        For attempt = 1 To 120
            Try
                If Http.GetAsync("Default.aspx").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(1000)
        Next
        Throw New TimeoutException("The site did not start.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, so anything the script started stops too.
        Start.Kill(True)
    End Sub
End Class

''' <summary>
''' xUnit's IClassFixture gives every test in this class the same Site, so the site starts once and
''' all tests share its database.
''' </summary>
Public Class SiteTests
    Implements IClassFixture(Of Site)

    Private ReadOnly Http As HttpClient

    Public Sub New(site As Site)
        Http = site.Http
    End Sub

    Private Function [Get](url As String) As String
        Return Http.GetStringAsync(url).Result
    End Function

    ' Posts the page's form back as a browser does when the control named by target raises a postback.
    Private Function PostBack(url As String, page As String, target As String, ParamArray fields As String()) As HttpResponseMessage
        ' Copies only hidden inputs whose attributes come in exactly this order, decoding their
        ' HTML-encoded values; ToDictionary throws if two share a name.
        Dim form = Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        form("__EVENTTARGET") = target
        ' fields holds name/value pairs, so an odd count throws at fields(i + 1).
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Http.PostAsync(url, New FormUrlEncodedContent(form)).Result
    End Function

    ' Clicks the postback link just before the markup that follows it, and returns the page that comes back.
    Private Function Click(url As String, page As String, follows As String) As String
        ' follows is a regex fragment placed right after the link, so "&gt;</a>" picks the pager's
        ' next link; with no match, target is empty.
        Dim target = Regex.Match(page, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & follows).Groups(1).Value
        Return PostBack(url, page, target).Content.ReadAsStringAsync().Result
    End Function

    Private Function Box(page As String, name As String) As String
        ' When a box has no value attribute, the group is unmatched and the result is "", which is
        ' how a null column shows.
        Return WebUtility.HtmlDecode(Regex.Match(page, "<input type=""text""(?: value=""([^""]*)"")? name=""" & name & """").Groups(1).Value)
    End Function

    ' Counts this machine's open TCP connections to the SQL Server stand-in's port 1433 (0599).
    Private Function DatabaseConnections() As Integer
        ' Matches lines whose remote port is 0599 and whose state is 01 (established), so only
        ' client-side ends are counted.
        Return Regex.Matches(File.ReadAllText("/proc/net/tcp"), " [0-9A-F]+:[0-9A-F]{4} [0-9A-F]+:0599 01 ").Count
    End Function

    <Fact>
    Public Sub ShopListShowsEachShopOnce()
        Dim page = [Get]("Default.aspx")
        Assert.Single(Regex.Matches(page, "<option value=""ENGINE SHOP"">"))
        Assert.Single(Regex.Matches(page, "<option value=""PAINT"">"))
    End Sub

    <Fact>
    Public Sub ChoosingAShopRedirectsToItsParts()
        Dim response = PostBack("Default.aspx", [Get]("Default.aspx"), "DropDownList1", "DropDownList1", "ENGINE SHOP")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("Testing.aspx?SHOP=ENGINE SHOP", Uri.UnescapeDataString(response.Headers.Location.OriginalString))
    End Sub

    <Fact>
    Public Sub PartsListShowsOnlyTheChosenShopsParts()
        ' SHOP carries a trailing space, which must still match because = comparisons ignore
        ' trailing spaces.
        Dim page = [Get]("Testing.aspx?SHOP=PAINT%20")
        Assert.Contains("<td>016662001</td><td>8010</td><td>PAINT, ENAMEL</td><td>PAINT</td>", page)
        Assert.Contains("<td>016662002</td>", page)
        Assert.DoesNotContain("ENGINE SHOP", page)
    End Sub

    <Fact>
    Public Sub PagerShowsTheSecondPage()
        Const url = "Testing.aspx?SHOP=ENGINE%20SHOP%20"
        Dim first = [Get](url)
        Assert.Contains("<td>015551010</td>", first)
        ' 015551010 on the first page and 015551011 on the second fix where the page boundary
        ' falls.
        Assert.DoesNotContain("<td>015551011</td>", first)
        Dim second = Click(url, first, "&gt;</a>")
        Assert.Contains("<td>015551011</td>", second)
        Assert.Contains("<td>015551012</td>", second)
        Assert.DoesNotContain("<td>015551001</td>", second)
    End Sub

    <Fact>
    Public Sub SelectFillsTheBoxesAndLeavesANullColumnEmpty()
        Const url = "Testing.aspx?SHOP=PAINT%20"
        Dim page = [Get](url)
        Dim result = Click(url, page, "Select</a></td><td>016662002<")
        Assert.Equal("016662002", Box(result, "txtNIIN"))
        Assert.Equal("", Box(result, "txtFSC"))
        Assert.Equal("BRUSH, PAINT", Box(result, "txtNoun"))
        Assert.Equal("PAINT", Box(result, "txtShop"))
        ' Each click hands its connection back, so more clicks open no more connections.
        Dim connections = DatabaseConnections()
        For clicks = 1 To 3
            Click(url, page, "Select</a></td><td>016662002<")
        Next
        ' The lower bound 0 lets pooled connections close meanwhile; only connections left open
        ' beyond the earlier count fail the test.
        Assert.InRange(DatabaseConnections(), 0, connections)
    End Sub

    <Fact>
    Public Sub UnknownShopGivesAnEmptyGrid()
        Dim page = [Get]("Testing.aspx?SHOP=NO%20SUCH%20SHOP")
        ' The grid is still rendered for an unknown shop, just with no rows.
        Assert.Contains("id=""dgTesting""", page)
        Assert.DoesNotContain(">Select</a>", page)
    End Sub
End Class
