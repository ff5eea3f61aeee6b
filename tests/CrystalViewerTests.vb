Imports System.Web.Caching

''' <summary>
''' The jobs of CrystalViewer.aspx, driven over HTTP through the report selector as a browser would.
''' </summary>
Public Class CrystalViewerTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test has its own Browser,
    ''' cookie container and session.
    ''' </summary>
    Private ReadOnly _browser As New Browser()

    ''' <summary>
    ''' The query is appended after report=AccountBalances, so callers start it with "&amp;". Open
    ''' adds ModuleId=7 and user=tester.
    ''' </summary>
    Private Function OpenBalances(Optional ByVal query As String = "") As String
        Return Browser.Text(_browser.Open("report=AccountBalances" & query))
    End Function

    <Fact>
    Public Sub ViewShowsRowsHeaderParametersAndPaperOfTheReport()
        ' p.Region has no second dot, so the selector makes a parameter named Region with no
        ' SubReport, and it renders on the main report with no prefix.
        Dim page As String = OpenBalances("&branch=Harbour&title=Balances&p.Region=North")

        Assert.Contains("1001 | Ana Marin | 2500.00", page)
        Assert.Contains("1008 | Max Roth | 15.75", page)
        Assert.Contains("BankName = Pelravia Bank", page)
        Assert.Contains("Branch = Harbour", page)
        Assert.Matches("ReportNo = \r?\nReportTitle = Balances", page)
        ' The viewer stub HTML-encodes the render, so the quotes arrive as &#39;. The pattern
        ' wants a two-digit day, a three-letter month and a four-digit year.
        Assert.Matches("PrintingDetails = Printed by &#39;tester&#39; on \d\d-\w{3}-\d{4} at \d{1,2}:\d{1,2}\r?\n", page)
        Assert.Contains("BankAddress = 1 Harbour Street, Pelravia", page)
        Assert.Contains("BankContact = +00 100 200 300", page)
        Assert.Contains("Region = North", page)
        ' The option values are the enum numbers in Shared.vb: 9 is PaperSize.A4 and 0 is
        ' PaperOrientation.Portrait.
        Assert.Contains("<option selected=""selected"" value=""9"">A4</option>", page)
        Assert.Contains("<option selected=""selected"" value=""0"">Portrait</option>", page)
        Assert.Contains("uxPaperSize"">A4</span>", page)
        Assert.Contains("uxPaperOrientation"">Portrait</span>", page)

        ' A postback works from the page's own copy; the selector's value was cleared.
        Assert.Contains("1001 | Ana Marin", Browser.Text(_browser.PostBack(page, "uxRefresh=Refresh")))
        ' A plain GET with no postback finds no report to open and fails with status 500, not an
        ' empty viewer.
        Assert.Equal(HttpStatusCode.InternalServerError, _browser.Get("CrystalViewer.aspx").StatusCode)
    End Sub

    <Fact>
    Public Sub ViewShowsSubReportRowsAndParameter()
        ' p.Transactions.Currency splits into Transactions and Currency, which gives a parameter
        ' for the sub-report named Transactions.
        Dim page As String = Browser.Text(_browser.Open("report=BranchStatement&p.Transactions.Currency=EUR"))

        Assert.Contains("B02 | Old Town", page)
        Assert.Contains("Transactions.Currency = EUR", page)
        ' AddParametersAndRows prefixes each sub-report row with its name and a dot, and joins the
        ' row's values with " | ".
        Assert.Contains("Transactions.2026-12-02 | -42.10", page)
    End Sub

    <Fact>
    Public Sub RefreshAppliesTheChosenPaperSizeAndOrientation()
        ' 8 is PaperSize.A3 and 1 is Landscape. PostBack prefixes each control name with
        ' ctl00$CPH_HelpDesk$.
        Dim page As String = Browser.Text(_browser.PostBack(OpenBalances(), "uxPaperSizeList=8", "uxPaperOrientationList=1", "uxRefresh=Refresh"))

        Assert.Contains("uxPaperSize"">A3</span>", page)
        Assert.Contains("uxPaperOrientation"">Landscape</span>", page)
        ' The viewer stub reads this text from the bound ReportDocument's PrintOptions, so it
        ' shows the report itself got the paper, not just the labels.
        Assert.Contains("Paper size: A3, orientation: Landscape", page)

        ' A later postback rebuilds the report and keeps the chosen paper.
        Assert.Contains("Paper size: A3, orientation: Landscape", Browser.Text(_browser.PostBack(page)))
    End Sub

    <Fact>
    Public Sub ExportButtonSendsEachFormatAndThePageRange()
        Dim page As String = OpenBalances()
        ' Each entry holds an ExportFormatType number, its media type and its extension, as in the
        ' engine stub's Formats table.
        For Each format As String() In {({"4", "application/vnd.ms-excel", ".xls"}), ({"8", "application/vnd.ms-excel", ".xls"}),
                                        ({"7", "text/html", ".htm"}), ({"5", "application/pdf", ".pdf"}),
                                        ({"2", "application/rtf", ".rtf"}), ({"3", "application/msword", ".doc"})}
            ' The button named uxDoExportToExcel exports whichever format the list holds, not only
            ' Excel.
            Dim export As HttpResponseMessage = _browser.PostBack(page, "uxExportFormatType=" & format(0), "uxDoExportToExcel=Export")
            Assert.Equal(format(1), export.Content.Headers.ContentType.MediaType)
            ' ExportToHttpResponse appends the format's extension to the attachment name only when
            ' asAttachment is set.
            Assert.EndsWith(format(2), export.Content.Headers.ContentDisposition.FileName)
            Assert.Equal("attachment", export.Content.Headers.ContentDisposition.DispositionType)
            Assert.Contains("1008 | Max Roth", Browser.Text(export))
            ' No .tmp file with the attachment's base name may be left in the temp folder.
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), Path.ChangeExtension(export.Content.Headers.ContentDisposition.FileName, ".tmp"))))
        Next

        ' Render makes (rows + 3 - 1) \ 3 pages. For example, 7 rows give 3 pages, so the range 2
        ' to 3 drops only page 1.
        Dim range As String = Browser.Text(_browser.PostBack(page, "uxExportFormatType=5", "uxUsePageRange=on", "uxFirstPageNumber=2", "uxLastPageNumber=3", "uxDoExportToExcel=Export"))
        Assert.DoesNotContain("Page 1", range)
        Assert.Contains("Page 2", range)
        Assert.Contains("Page 3", range)

        ' In Render a first page above the last matches no page. Seeing Page 1 and Page 3
        ' therefore means the export did not carry 3 to 2 as a range.
        Dim reversed As String = Browser.Text(_browser.PostBack(page, "uxExportFormatType=5", "uxUsePageRange=on", "uxFirstPageNumber=3", "uxLastPageNumber=2", "uxDoExportToExcel=Export"))
        Assert.Contains("Page 1", reversed)
        Assert.Contains("Page 3", reversed)
    End Sub

    <Fact>
    Public Sub FormatInTheQueryStreamsThatExport()
        For Each format As String() In {({"5", "application/pdf"}), ({"4", "application/vnd.ms-excel"}), ({"8", "application/vnd.ms-excel"})}
            ' The viewer query ?format=N makes the page stream that export in place of showing the
            ' viewer.
            Dim export As HttpResponseMessage = _browser.Open("report=AccountBalances", "?format=" & format(0))
            Assert.Equal(format(1), export.Content.Headers.ContentType.MediaType)
            Assert.Contains("1001 | Ana Marin", Browser.Text(export))
        Next
    End Sub

    <Fact>
    Public Sub LocalDiskExportSavesTheFileForTheCacheCallbackToDelete()
        Dim saved As HttpResponseMessage = _browser.Open("report=AccountBalances", "?format=5&exportOption=LocalDisk")
        ' Browser does not follow redirects, so the Location names the saved temp file as
        ' AccountStatement.aspx's filename argument.
        Dim target As Match = Regex.Match(saved.Headers.Location.OriginalString, "AccountStatement\.aspx\?filename=(tmp\w+\.pdf)$")
        Assert.True(target.Success, saved.Headers.Location.OriginalString)
        Dim exported As String = Path.Combine(Path.GetTempPath(), target.Groups(1).Value)
        Assert.Contains("1001 | Ana Marin", File.ReadAllText(exported))
        Assert.False(File.Exists(Path.ChangeExtension(exported, ".tmp")))

        ' What the cache calls when the entry that the export added is removed.
        CrystalViewer.ExportFileCacheRemoveCallback("exportFile", exported, CacheItemRemovedReason.Expired)
        ' The callback takes the cache value as the path of the file to delete.
        Assert.False(File.Exists(exported))

        ' Excel is saved with the Excel options that the page builds: column headings on.
        saved = _browser.Open("report=AccountBalances", "?format=4&exportOption=LocalDisk")
        exported = Path.Combine(Path.GetTempPath(), Regex.Match(saved.Headers.Location.OriginalString, "tmp\w+\.xls$").Value)
        ' Render writes every parameter line first, then the headings, then "Page 1". The first
        ' line without " = " is therefore the headings line, written only when
        ' ExcelTabHasColumnHeadings is set.
        Assert.StartsWith("AccountNo | Holder | Balance", File.ReadAllLines(exported).SkipWhile(Function(line) line.Contains(" = ")).First())
    End Sub

    <Fact>
    Public Sub BackOpensTheReferrerOrTheModulesSelectorAndSendToHoOpensItsPage()
        Dim page As String = Browser.Text(_browser.Open("report=AccountBalances"))
        ' With no referrer, Back opens the selector for the session's module, here 7 from Open's
        ' ModuleId=7.
        Assert.Contains("onclick=""window.open(&#39;ReportSelector.aspx?ModuleId=7&#39;,&#39;_self&#39;);return false;""", page)
        Assert.Contains("onclick=""window.open(&#39;sendtoho.aspx&#39;);return false;""", page)

        ' Browser.Get sends the referrer as an absolute URI, and Back uses only its path and
        ' query.
        page = Browser.Text(_browser.Open("report=AccountBalances", referrer:="/Menu.aspx?from=reports"))
        Assert.Contains("onclick=""window.open(&#39;/Menu.aspx?from=reports&#39;,&#39;_self&#39;);return false;""", page)

        ' back=0 makes the selector set ShowBackButton to False, and the button is then not
        ' rendered at all.
        Assert.DoesNotContain("uxBack", Browser.Text(_browser.Open("report=AccountBalances&back=0")))
    End Sub

    <Fact>
    Public Sub CustomPaperSizeFromConfigIsAppliedOrItsErrorWritten()
        Dim response As HttpResponseMessage = _browser.Open("report=BranchStatement")
        Dim page As String = Browser.Text(response)

        ' Both outcomes must answer 200, so a printer error does not fail the request. IndexOf
        ' above 0 means text came before the html tag.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("B01 | Harbour", page)
        ' The report is stored as Landscape: either the configured paper was applied, with
        ' Portrait, or the printer's error was written before the page.
        Assert.True(page.Contains("uxPaperOrientation"">Portrait</span>") OrElse page.IndexOf("<html>") > 0, page)
    End Sub

    <Fact>
    Public Sub PageRangeTakesValForExcelAndCIntForTheOthers()
        Dim page As String = OpenBalances()

        ' Val("x") gives 0 for Excel, so the range is 0 to 2, which passes pages 1 and 2 and drops
        ' page 3.
        Dim excel As String = Browser.Text(_browser.PostBack(page, "uxExportFormatType=4", "uxUsePageRange=on", "uxFirstPageNumber=x", "uxLastPageNumber=2", "uxDoExportToExcel=Export"))
        Assert.Contains("Page 2", excel)
        Assert.DoesNotContain("Page 3", excel)

        Dim pdf As HttpResponseMessage = _browser.PostBack(page, "uxExportFormatType=5", "uxUsePageRange=on", "uxFirstPageNumber=x", "uxLastPageNumber=2", "uxDoExportToExcel=Export")
        ' For other formats CInt("x") throws InvalidCastException, so the request fails with
        ' status 500.
        Assert.Equal(HttpStatusCode.InternalServerError, pdf.StatusCode)
    End Sub

    <Fact>
    Public Sub QueryFormatOtherThanPdfOrExcelKeepsTheListsFormat()
        ' 7 is neither PDF (5) nor Excel (4 or 8). The Excel media type shows the export kept the
        ' format list's value instead of HTML.
        Dim export As HttpResponseMessage = _browser.Open("report=AccountBalances", "?format=7")

        Assert.Equal("application/vnd.ms-excel", export.Content.Headers.ContentType.MediaType)
    End Sub

    <Fact>
    Public Sub EmptyBranchAndTitleKeepTheReportsOwnTitle()
        Dim page As String = OpenBalances()

        ' Without branch in the query, Branch renders empty. Without title, ReportNo and
        ' ReportTitle keep the report's own values.
        Assert.Matches("Branch = \r?\n", page)
        Assert.Contains("ReportNo = RPT-001", page)
        Assert.Contains("ReportTitle = Account Balances", page)
    End Sub

End Class
