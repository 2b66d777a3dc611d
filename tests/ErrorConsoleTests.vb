Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports Xunit

' Drives the page that stubs/start serves; each test starts from one row in each table.
Public Class ErrorConsoleTests
    ''' <summary>
    ''' Count sums the rows of both tables as one scalar, used to check whether a purge deleted
    ''' anything.
    ''' </summary>
    Const Url = "http://127.0.0.1:8080/Default.aspx", Count = "SELECT (SELECT COUNT(*) FROM ErrorConsole) + (SELECT COUNT(*) FROM ErrorConsole_AV)"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this reset runs before every test, turning
    ''' PassiveNode off and emptying the account culture.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM ErrorConsole; DELETE FROM ErrorConsole_AV; UPDATE SystemSettings SET PassiveNode = FALSE; UPDATE UserAccounts SET UserCultureInfo = ''; " &
            "INSERT INTO ErrorConsole (DebugDateTime, ErrorMessage) VALUES ('2026-03-04 17:05:06', 'Disk full'); " &
            "INSERT INTO ErrorConsole_AV (DebugDateTime, ErrorMessage) VALUES ('2026-03-06 09:10:11', 'AV scan failed')")
    End Sub

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, such as the Count total, or Nothing
    ''' for statements without results.
    ''' </summary>
    Private Shared Function Sql(Text As String) As Object
        Using Connection As New MySqlConnection("Server=127.0.0.1;Database=errorconsole;User ID=errorconsole;Password=errorconsole")
            Connection.Open()
            Return New MySqlCommand(Text, Connection).ExecuteScalar()
        End Using
    End Function

    ' A new session of Account, whose password is its name.
    Private Shared Function Browser(Optional Account As String = "admin") As HttpClient
        ' The cookie container keeps one ASP.NET session across this client's requests, and the
        ' credentials answer the server's Basic challenge for the page's URL.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .Credentials = New CredentialCache From {{New Uri(Url), "Basic", New NetworkCredential(Account, Account)}}})
    End Function

    ' Opens the page, then posts it back with its own hidden fields and Fields (name, value, ...).
    Private Shared Function Post(Http As HttpClient, ParamArray Fields() As String) As HttpResponseMessage
        ' The regex collects the page's hidden fields such as __VIEWSTATE, decoding their HTML
        ' entities so they post back unchanged; Fields then overwrite them, and setting
        ' __EVENTTARGET to a control's ID imitates its postback link.
        Dim Form = Regex.Matches(Http.GetStringAsync(Url).Result, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        ' Fields are name, value pairs; an odd count throws on the last Fields(Index + 1).
        For Index = 0 To Fields.Length - 1 Step 2
            Form(Fields(Index)) = Fields(Index + 1)
        Next
        Return Http.PostAsync(Url, New FormUrlEncodedContent(Form)).Result
    End Function

    ' Each grid's data rows as "date|message".
    Private Shared Function Grids(Html As String) As String()()
        ' Skip(1) drops the text before the first table; header rows use th and filter rows start
        ' with an input, so only data rows match, by their first two cells.
        Return Html.Split("<table").Skip(1).Select(Function(Table) Regex.Matches(Table, "<tr><td>([^<]*)</td><td>([^<]*)</td>").Select(Function(m) m.Groups(1).Value & "|" & m.Groups(2).Value).ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub AdminSeesBothTablesInTheAccountsCulture()
        Dim Html = Browser().GetStringAsync(Url).Result
        Assert.Equal({"3/4/2026 5:05:06 PM|Disk full"}, Grids(Html)(0))
        Assert.Equal({"3/6/2026 9:10:11 AM|AV scan failed"}, Grids(Html)(1))
        ' A new Browser is needed because the culture is copied into the session only when it
        ' starts.
        Sql("UPDATE UserAccounts SET UserCultureInfo = 'de-DE'")
        Assert.Equal({"04.03.2026 17:05:06|Disk full"}, Grids(Browser().GetStringAsync(Url).Result)(0))
    End Sub

    <Fact>
    Public Sub AccountWithoutTheRoleIsSentToTheErrorPage()
        ' GetAsync follows the redirect, so RequestMessage holds the final address rather than the
        ' page's.
        Dim Response = Browser("user").GetAsync(Url).Result
        Assert.Equal("/error/nonsecurityadmin.aspx", Response.RequestMessage.RequestUri.AbsolutePath)
        Assert.Contains("not a security administrator", Response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub ExportDownloadsBothTablesAsQuotedCSV()
        ' The comma, quotes and line feed force quoting; the earlier date puts this row last.
        Sql("INSERT INTO ErrorConsole (DebugDateTime, ErrorMessage) VALUES ('2026-03-01', 'Disk, ""C""" & vbLf & "full')")
        Dim Response = Post(Browser(), "__EVENTTARGET", "ExportButton")
        Assert.Equal("text/csv", Response.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", Response.Content.Headers.ContentDisposition.DispositionType)
        ' Splitting on LF cuts the quoted field in two, and the final line break leaves an empty
        ' last element.
        Dim Lines = Response.Content.ReadAsStringAsync().Result.Split(vbLf)
        Assert.Equal("DebugDateTime,ErrorMessage", Lines(0))
        Assert.EndsWith(",AV scan failed", Lines(1))
        Assert.EndsWith(",Disk full", Lines(2))
        Assert.EndsWith(",""Disk, """"C""""", Lines(3))
        Assert.Equal({"full""", ""}, Lines.Skip(4))
    End Sub

    <Fact>
    Public Sub PurgeEmptiesBothTablesAndGrids()
        Dim Html = Post(Browser(), "__EVENTTARGET", "PurgeButton").Content.ReadAsStringAsync().Result
        ' Both grids still render, each with no data rows.
        Assert.Equal({({}), ({})}, Grids(Html))
        Assert.Equal(0L, Sql(Count))
    End Sub

    <Fact>
    Public Sub PassiveNodeRefusesThePurge()
        Sql("UPDATE SystemSettings SET PassiveNode = TRUE")
        Dim Http = Browser()
        Dim Button = Regex.Match(Http.GetStringAsync(Url).Result, "<a id=""PurgeButton""[^>]*>").Value
        Assert.Contains("stLink_Disabled", Button)
        Assert.DoesNotContain("confirm", Button)
        ' Posting the purge anyway must fail, and both rows must remain.
        Assert.False(Post(Http, "__EVENTTARGET", "PurgeButton").IsSuccessStatusCode)
        Assert.Equal(2L, Sql(Count))
    End Sub

    <Fact>
    Public Sub FilterOffersTheKeptOperatorsAndNarrowsTheRows()
        Sql("INSERT INTO ErrorConsole (DebugDateTime, ErrorMessage) VALUES ('2026-03-05', 'Timeout')")
        Dim Http = Browser()
        ' The list must end at LessThanOrEqualTo, so the page is expected to drop the later
        ' operators that the stub adds.
        Dim Operators = Regex.Match(Http.GetStringAsync(Url).Result, "<select name=""RadGrid2\$ErrorMessage\$op"">.*?</select>").Value
        Assert.Equal("NoFilter Contains DoesNotContain StartsWith EndsWith EqualTo NotEqualTo GreaterThan LessThan GreaterThanOrEqualTo LessThanOrEqualTo",
                     String.Join(" ", Regex.Matches(Operators, "<option>(\w+)").Select(Function(m) m.Groups(1).Value)))
        ' Lowercase disk still matches Disk full, since DataView LIKE ignores case by default,
        ' while the Timeout row is filtered out.
        Dim Html = Post(Http, "RadGrid1$ErrorMessage$op", "Contains", "RadGrid1$ErrorMessage$v", "disk").Content.ReadAsStringAsync().Result
        Assert.Equal({"3/4/2026 5:05:06 PM|Disk full"}, Grids(Html)(0))
    End Sub
End Class
