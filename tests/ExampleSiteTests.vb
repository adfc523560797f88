' Drives the example site (started with example/start) in headless Debian Chromium, as a user would.
Public Class ExampleSite
    Implements IDisposable

    Public ReadOnly Browser As Chrome.ChromeDriver
    Private ReadOnly Server As Process

    Public Sub New()
        ' The script path climbs four directories above the test binaries' folder and then into
        ' example/start, so the test output must sit at that depth under the repository.
        Server = Process.Start("bash", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../example/start"))
        ' The loop polls once a second for up to 60 attempts; if every attempt fails, it ends
        ' without throwing and the constructor still goes on to start the browser.
        For attempt As Integer = 1 To 60
            Try
                ' Any successful download of Default.aspx counts as ready. Only a WebException
                ' means "not yet"; any other exception escapes the constructor.
                Call New Net.WebClient().DownloadString("http://127.0.0.1:8080/Default.aspx")
                Exit For
            Catch ex As Net.WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
        Dim options As New Chrome.ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
        ' These flags run Chromium without a window or GPU and switch off its background
        ' networking, updates and sync.
        options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-background-networking", "--disable-component-update", "--disable-sync", "--no-first-run")
        Browser = New Chrome.ChromeDriver(Chrome.ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options)
    End Sub

    ''' <summary>
    ''' The browser is quit before the server is stopped. SIGTERM goes to the bash process started
    ''' in the constructor, and the method waits first for kill and then for that process to exit.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Browser.Quit()
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit()
    End Sub
End Class

Public Class ExampleSiteTests
    Implements IClassFixture(Of ExampleSite)

    Private ReadOnly Browser As Chrome.ChromeDriver

    ''' <summary>
    ''' xUnit builds the ExampleSite fixture once for this class and passes it to every test, so all
    ''' tests share one server and one browser. Each test therefore starts by opening its page.
    ''' </summary>
    Public Sub New(site As ExampleSite)
        Browser = site.Browser
    End Sub

    Private Sub Open(page As String)
        Browser.Navigate().GoToUrl("http://127.0.0.1:8080/" & page)
    End Sub

    Private Function Box(id As String) As IWebElement
        Return Browser.FindElement(By.Id(id))
    End Function

    ' Presses a filter button and waits for the postback's page.
    Private Sub Press(button As String)
        ' The grid is captured before the click so the wait can tell when the page has been
        ' replaced.
        Dim grid = Browser.FindElement(By.Id("grid"))
        ' The button text goes into the selector unquoted, so it must be a plain CSS identifier
        ' such as Filter, Clear or Refresh.
        Browser.FindElement(By.CssSelector("input[value=" & button & "]")).Click()
        ' After the postback, the old grid element no longer exists, so reading TagName throws a
        ' WebDriverException and the condition becomes true. If this does not happen within 30
        ' seconds, the wait times out and throws.
        Call New Support.UI.WebDriverWait(Browser, TimeSpan.FromSeconds(30)).Until(
            Function(d)
                Try
                    Return grid.TagName Is Nothing
                Catch ex As WebDriverException
                    Return True
                End Try
            End Function)
    End Sub

    ' The texts of column n (1-based) in the grid's data rows.
    Private Function Column(n As Integer) As String()
        ' Header and filter cells are th, so only data rows match. For example, Column(2) on
        ' Default.aspx gives the product names.
        Return Browser.FindElements(By.CssSelector("#grid td:nth-child(" & n & ")")).Select(Function(td) td.Text).ToArray()
    End Function

    ' What each cell of the filter row holds: placeholders, button texts, "checkbox" or "select".
    Private Function FilterRow() As String
        ' Within each th of the first row, a select yields "select" and a checkbox yields
        ' "checkbox". Any other control yields its placeholder, or its value when it has none, as
        ' buttons do. Controls in a cell are joined by spaces and cells by "|", so "min max" is
        ' one cell holding two boxes.
        Return String.Join("|", Browser.FindElements(By.CssSelector("#grid tr:first-child th")).Select(
            Function(th) String.Join(" ", th.FindElements(By.CssSelector("input:not([type=hidden]), select")).Select(
                Function(c) If(c.TagName = "select", "select", If(c.GetAttribute("type") = "checkbox", "checkbox", If(c.GetDomAttribute("placeholder"), c.GetDomAttribute("value"))))))))
    End Function

    <Fact>
    Public Sub FilterRowShowsAFilterOverEachColumn()
        Open("Default.aspx")
        Assert.Equal("Filter Clear|contains|min max|min max|min max|checkbox|select", FilterRow())
    End Sub

    <Fact>
    Public Sub FilterLeavesOnlyMatchingRowsAndKeepsTheValues()
        Open("Default.aspx")
        ' The apostrophe checks that quotes in a filter value neither break matching nor get lost
        ' from the box after the postback.
        Box("filter_Name").SendKeys("r's")
        Press("Filter")
        Assert.Equal({"Baker's bread"}, Column(2))
        Assert.Equal("r's", Box("filter_Name").GetAttribute("value"))

        Box("filter_Name").Clear()
        Box("filter1_Quantity").SendKeys("6")
        Browser.FindElement(By.CssSelector("#filter1_Featured option[value=false]")).Click()
        Press("Filter")
        Assert.Equal({"Apple"}, Column(2))
        Assert.Equal("6", Box("filter1_Quantity").GetAttribute("value"))
        Assert.Equal("false", Box("filter1_Featured").GetAttribute("value"))

        Box("filter1_Quantity").Clear()
        Browser.FindElement(By.CssSelector("#filter1_Featured option[value='']")).Click()
        Box("filter2_Added").SendKeys("01/15/2024")
        Press("Filter")
        Assert.Equal({"Apple", "Baker's bread"}, Column(2))
        Assert.Equal("01/15/2024", Box("filter2_Added").GetAttribute("value"))

        Box("filter2_Added").Clear()
        ' A "*" is matched literally rather than as a wildcard, so no row is left.
        Box("filter_Name").SendKeys("*")
        Press("Filter")
        Assert.Empty(Column(2))
    End Sub

    <Fact>
    Public Sub BadNumberIsMarkedAndNotPosted()
        Open("Default.aspx")
        ' Tab moves focus away so the box's validation runs. A non-empty style marks the bad
        ' value, and the four rows after Press show it was not applied.
        Box("filter1_Quantity").SendKeys("abc" & Keys.Tab)
        Assert.NotEqual("", Box("filter1_Quantity").GetAttribute("style"))
        Press("Filter")
        Assert.Equal(4, Column(2).Length)

        Box("filter1_Quantity").SendKeys("10" & Keys.Tab)
        Assert.Equal("", Box("filter1_Quantity").GetAttribute("style"))
        Press("Filter")
        Assert.Equal({"Apple", "Baker's bread"}, Column(2))
    End Sub

    <Fact>
    Public Sub ClearEmptiesEveryFilterAndShowsAllRows()
        Open("Default.aspx")
        Box("filter_Name").SendKeys("bread")
        Browser.FindElement(By.CssSelector("#filter1_Featured option[value=true]")).Click()
        Box("filter1_InStock").Click()
        Press("Filter")
        Assert.Equal({"Baker's bread"}, Column(2))

        Press("Clear")
        Assert.Equal(4, Column(2).Length)
        Assert.Equal("", Box("filter_Name").GetAttribute("value"))
        Assert.Equal("", Box("filter1_Featured").GetAttribute("value"))
        ' Clear puts the three-state checkbox back into the indeterminate "any" state.
        Assert.Equal("True", Box("filter1_InStock").GetDomProperty("indeterminate"))
    End Sub

    <Fact>
    Public Sub ThreeStateCheckboxStepsTickedUntickedAny()
        Open("Default.aspx")
        ' Each tuple gives the expected names, checked and indeterminate after one more click.
        ' Starting from "any", the three clicks step through ticked, unticked and back to any.
        Dim expected = {({"Apple", "Baker's bread"}, "True", "False"), ({"Cherry jam", "Bread knife"}, "False", "False"), ({"Apple", "Baker's bread", "Cherry jam", "Bread knife"}, "False", "True")}
        For Each state In expected
            Box("filter1_InStock").Click()
            Press("Filter")
            Assert.Equal(state.Item1, Column(2))
            Assert.Equal(state.Item2, Box("filter1_InStock").GetDomProperty("checked"))
            Assert.Equal(state.Item3, Box("filter1_InStock").GetDomProperty("indeterminate"))
        Next
    End Sub

    <Fact>
    Public Sub DataTableGridFiltersAndClears()
        Open("Table.aspx")
        ' On Table.aspx the button cell comes last, and both the integer and the date columns get
        ' min/max boxes.
        Assert.Equal("contains|min max|min max|Filter Clear", FilterRow())
        Box("filter_Customer").SendKeys("l")
        Box("filter1_Items").SendKeys("abc")
        ' Alan was shipped on exactly this date. He alone survives the name filter and this date
        ' bound together, while "abc" in Items has no effect on the result.
        Box("filter2_Shipped").SendKeys("01/10/2024")
        Press("Filter")
        Assert.Equal({"Alan"}, Column(1))

        Press("Clear")
        Assert.Equal({"Ada", "Grace", "Alan", "Linus"}, Column(1))
    End Sub

    <Fact>
    Public Sub GridOverAnotherSourcePostsBack()
        ' Xml.aspx binds the grid to a source other than a DataTable. The test checks that a
        ' postback still lists the same rows.
        Open("Xml.aspx")
        Press("Refresh")
        Assert.Equal({"Emma", "Persuasion"}, Column(1))
    End Sub
End Class
