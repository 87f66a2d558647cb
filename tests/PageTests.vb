''' <summary>
''' Drives the running site over HTTP through the fixture's shared client and checks the returned
''' markup with regular expressions. Home fetches the page, PostBack replays the page's hidden
''' fields plus chosen fields, and Toggle finds a row's expand link and posts its target and
''' argument. Each Toggle posts the previous response, so the view state carries earlier expansions
''' into the next request and calls can be chained. AssertWholeHierarchy checks the headers and row
''' counts of an Excel export.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    Private Shared Function Text(response As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        ' Asserts 200 before reading, then drops whitespace between tags so fragments like
        ' "</td><td>" match however the page is laid out.
        Return Regex.Replace(response.Content.ReadAsStringAsync().Result, ">\s+<", "><")
    End Function

    Private Function Home() As String
        Return Text(Site.Client.GetAsync("Default.aspx").Result)
    End Function

    ''' <summary>Posts the page's form back as a browser does, with the given fields.</summary>
    Private Function PostBack(page As String, ParamArray fields As String()) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        ' Hidden inputs carry the view state and event fields. Their values arrive HTML-encoded,
        ' so they are decoded before being re-encoded as form data. The pattern only matches when
        ' the attributes appear in the order type, name, id, value.
        For Each hidden As Match In Regex.Matches(page, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        ' fields are name/value pairs: ("btnExport", "Export to Excel") sets one field. Later
        ' entries overwrite hidden ones of the same name. An odd count throws at fields(i + 1).
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Site.Client.PostAsync("Default.aspx", New FormUrlEncodedContent(form)).Result
    End Function

    ''' <summary>Clicks the expand or collapse control of the row that begins with the given cells.</summary>
    Private Function Toggle(page As String, row As String) As String
        ' The link text is one character (+ or -), and the row's cells must follow its cell
        ' directly. "<td>67890</td>" therefore picks the employee row, not a category row that
        ' starts later with the same number. With no match, both groups are empty strings.
        Dim link As Match = Regex.Match(page, "__doPostBack\('(\w+)','([^']*)'\)"">.</a></td>" & row)
        Return Text(PostBack(page, "__EVENTTARGET", link.Groups(1).Value, "__EVENTARGUMENT", link.Groups(2).Value))
    End Function

    Private Shared Sub AssertWholeHierarchy(response As HttpResponseMessage)
        Assert.Equal("application/vnd.ms-excel", response.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", response.Content.Headers.ContentDisposition.DispositionType)
        Assert.EndsWith(".xls", response.Content.Headers.ContentDisposition.FileName)
        Dim export As String = Text(response)
        Assert.DoesNotContain("__doPostBack", export)
        ' The trailing "<" ends each cell, so "TX<" does not count "TX1". Each category and
        ' address row appears once. Each employee's DoB/FullName row appears twice: once in the
        ' master table and once in the grid under its EI category.
        Assert.Equal({1, 1, 1, 1, 1, 1, 2, 2}, {"12345</td><td>EI<", "12345</td><td>EX<", "67890</td><td>EI<", "67890</td><td>EX<",
            "12345</td><td>Houston</td><td>TX<", "67890</td><td>Dallas</td><td>TX1<", "10/09/1977</td><td>Full Name 1<",
            "04/20/1980</td><td>Full Name 2<"}.Select(Function(row) Regex.Matches(export, row).Count))
    End Sub

    <Fact>
    Public Sub ShowsTheEmployees()
        Dim page As String = Home()
        Assert.Contains("<th>EmployeeNo</th><th>DoB</th><th>FullName</th>", page)
        Assert.Contains("<td>12345</td><td>10/09/1977</td><td>Full Name 1</td>", page)
        Assert.Contains("<td>67890</td><td>04/20/1980</td><td>Full Name 2</td>", page)
        Assert.Contains("value=""Export to Excel""", page)
    End Sub

    <Fact>
    Public Sub ExpandingAnEmployeeShowsItsCategories()
        Dim page As String = Toggle(Home(), "<td>67890</td>")
        Assert.Contains("<td>67890</td><td>EI</td><td>Employee Info</td>", page)
        Assert.Contains("<td>67890</td><td>EX</td><td>Extended Employee Info</td>", page)
        Assert.DoesNotContain("<td>12345</td><td>EI</td>", page)
    End Sub

    <Fact>
    Public Sub ExpandingACategoryShowsItsNestedGrid()
        ' Expanding a category requires its employee to be expanded first. The second Toggle posts
        ' the first one's response so both expansions hold.
        Dim page As String = Toggle(Toggle(Home(), "<td>67890</td>"), "<td>67890</td><td>EX</td>")
        Assert.Contains("<th>City</th><th>State</th></tr><tr><td>67890</td><td>Dallas</td><td>TX1</td></tr></table>", page)
        page = Toggle(page, "<td>67890</td><td>EI</td>")
        Assert.Contains("<table><tr><th>EmployeeNo</th><th>DoB</th><th>FullName</th></tr><tr><td>67890</td><td>04/20/1980</td><td>Full Name 2</td></tr></table>", page)
        Assert.Contains("Dallas", page)
    End Sub

    <Fact>
    Public Sub CollapsingHidesWhatWasUnderARowAndAnUnknownRowChangesNothing()
        Dim page As String = Toggle(Home(), "<td>12345</td>")
        ' The greedy match runs from the first "<table>" to the last "</table>". Argument "9"
        ' names no nested view item, so the grid must come back unchanged.
        Dim grid As String = Regex.Match(page, "<table>.*</table>").Value
        Assert.Equal(grid, Regex.Match(Text(PostBack(page, "__EVENTTARGET", "grdEmpData", "__EVENTARGUMENT", "9")), "<table>.*</table>").Value)
        Assert.DoesNotContain("<td>EI</td>", Toggle(page, "<td>12345</td>"))
    End Sub

    <Fact>
    Public Sub ExportButtonSendsEveryLevel()
        ' Only employee 67890 is expanded before the button is posted. The assertion therefore
        ' requires the export to contain 12345's levels too, which the user left collapsed.
        AssertWholeHierarchy(PostBack(Toggle(Home(), "<td>67890</td>"), "btnExport", "Export to Excel"))
    End Sub

    <Fact>
    Public Sub LoopHierarchyRecursiveExpandsEveryLevelForTheExport()
        Dim page As String = Path.Combine(SiteFixture.Root, "src/LoopHierarchy.aspx")
        ' Copies Default.aspx with a script that expands, configures and exports during
        ' OnPreRender. A plain GET thus runs LoopHierarchyRecursive without a button click. The
        ' copy is deleted in Finally so it does not outlive the test.
        File.WriteAllText(page, File.ReadAllText(Path.Combine(SiteFixture.Root, "src/Default.aspx")) &
            "<script runat=""server"">Protected Overrides Sub OnPreRender(e As EventArgs)" & vbLf &
            "LoopHierarchyRecursive(grdEmpData.MasterTableView) : ConfigureExport() : grdEmpData.MasterTableView.ExportToExcel() : End Sub</script>")
        Try
            AssertWholeHierarchy(Site.Client.GetAsync("LoopHierarchy.aspx").Result)
        Finally
            File.Delete(page)
        End Try
    End Sub
End Class
