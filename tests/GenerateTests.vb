Imports System.IO
Imports NPOI.HSSF.UserModel

''' <summary>
''' xUnit runs this named collection's tests one after another, and the constructor receives its
''' AppFixture.
''' </summary>
<Collection("App")>
Public Class GenerateTests
    Private ReadOnly App As AppFixture

    Public Sub New(ByVal App As AppFixture)
        Me.App = App
    End Sub

    ' Asserts that the texts stand in the page in this order.
    Private Sub AssertInOrder(ByVal Page As String, ParamArray Texts() As String)
        ' At moves past the end of each match, so a text listed twice must occur twice. For "xAyA"
        ' with texts "A","A", the first match is at 1, At becomes 2, and the second match is at 3.
        Dim At As Integer = 0
        For Each Text As String In Texts
            ' An ordinal search compares characters exactly, with no culture rules applied to
            ' markup or numbers.
            Dim Found As Integer = Page.IndexOf(Text, At, StringComparison.Ordinal)
            Assert.True(Found >= 0, "'" & Text & "' not found in order in: " & Page)
            At = Found + Text.Length
        Next
    End Sub

    ''' <summary>
    ''' The name is spliced into a quoted literal and matched over the whole Filter table, so only
    ''' names unique across the collection work.
    ''' </summary>
    Private Function FilterID(ByVal Name As String) As String
        Return AppFixture.Sql("SELECT FilterID FROM Filter WHERE FilterName='" & Name & "'")
    End Function

    <Fact>
    Public Sub DetailReportShowsTheFilteredRowsInOrderWithTotals()
        Dim SourceID As String = App.AddDataSource("View Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        ' Region is sorted ascending and Amount descending within it, and Amount is totaled. That
        ' is why East shows 250.50 before 100.00.
        Dim ReportID As String = ReportTests.SaveReport(Boss, SourceID, "Amounts", "Detail", "NA", "Region|A|N|N", "Amount|D|N|Y")
        FilterTests.SaveFilter(Boss, SourceID, "East West", "U", "NEW", "|Region|Is One Of|East,West|A")
        Dim Page As String = ReportTests.Generate(Boss, SourceID, ReportID, FilterID("East West"), "ViewPrint")
        ' The grand total of 725.75 is 250.50 + 100.00 + 300.00 + 75.25 from the 4 East and West
        ' rows. The filter's quoted name is shown below the titles.
        AssertInOrder(Page, "[ezWebReports Unlicensed Evaluation] - Amounts Title", "Sub Amounts", "'East West'",
            ">East<", ">250.50<", ">East<", ">100.00<", ">West<", ">300.00<", ">West<", ">75.25<", "Grand Total:", "(4 Records)", ">725.75<")
        Assert.DoesNotContain("North", Page)
    End Sub

    <Fact>
    Public Sub SummaryReportGroupsTheRowsOfAllItsFilters()
        Dim SourceID As String = App.AddDataSource("Summary View Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = ReportTests.SaveReport(Boss, SourceID, "Regions", "Summary", "NA", "Region|A|Y|N", "Amount|N|N|Y", "RecordCount|N|N|Y")
        Dim Page As String = ReportTests.Generate(Boss, SourceID, ReportID, "", "ViewPrint")
        ' The group sums add to 350.50 + 50.00 + 375.25 = 775.75, and the counts to 2 + 1 + 2 = 5.
        AssertInOrder(Page, ">East<", ">350.50<", ">2<", ">North<", ">50.00<", ">1<", ">West<", ">375.25<", ">2<", "Grand Total:", ">775.75<", ">5<")
        FilterTests.SaveFilter(Boss, SourceID, "Not North", "U", "NEW", "|Region|Does Not Equal|North|A")
        FilterTests.SaveFilter(Boss, SourceID, "Over 80", "U", "NEW", "|Amount|Is Greater Than|80|N")
        ' Two filter IDs joined by a comma both apply. North is dropped and 75.25 fails "over 80",
        ' leaving East 350.50 and West 300.00, which total 650.50.
        Page = ReportTests.Generate(Boss, SourceID, ReportID, FilterID("Not North") & "," & FilterID("Over 80"), "ViewPrint")
        AssertInOrder(Page, ">East<", ">350.50<", ">West<", ">300.00<", "Grand Total:", ">650.50<")
        Assert.DoesNotContain("North<", Page)
    End Sub

    <Fact>
    Public Sub DrillDownShowsTheDetailOfOneGroup()
        Dim SourceID As String = App.AddDataSource("Drill Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim DetailID As String = ReportTests.SaveReport(Boss, SourceID, "Drill Detail", "Detail", "NA", "Region|N|N|N", "SaleDate|A|N|N", "Amount|N|N|Y")
        ' The summary names the detail report as its drill-down target, so its groups link to that
        ' report.
        Dim SummaryID As String = ReportTests.SaveReport(Boss, SourceID, "Drill Summary", "Summary", DetailID, "Region|A|Y|N", "Amount|N|N|Y")
        Assert.Contains("HREF=JavaScript:dd(", ReportTests.Generate(Boss, SourceID, SummaryID, "", "ViewPrint"))
        ' This posts what a drill-down sends: one indexed field, operator and value, with
        ' ddNumParams giving the count.
        Dim Page As String = Boss.Post("GenerateReport.aspx", "ReportID", DetailID, "FilterID", "ALL",
            "ddFieldNames0", "Region", "ddOperators0", "=", "ddValues0", "West", "ddNumParams", "1")
        ' Only West rows remain, ordered by SaleDate, and they total 375.25.
        AssertInOrder(Page, "Drill Detail Title", ">West<", ">75.25<", ">West<", ">300.00<", "Grand Total:", ">375.25<")
        Assert.DoesNotContain("East", Page)

        ' a value with quotes and an ampersand, in the drill-down's description and in the script that drills further down
        AppFixture.Sql("CREATE TABLE Quoted AS SELECT * FROM Sales; UPDATE Quoted SET Region='Tom''s ""Best"" & Co' WHERE Region='West'", AppFixture.DataDatabase)
        Dim QuotedID As String = App.AddDataSource("Quoted Sales", "Quoted")
        DetailID = ReportTests.SaveReport(Boss, QuotedID, "Quoted Detail", "Detail", "NA", "Region|N|N|N", "Amount|N|N|Y")
        SummaryID = ReportTests.SaveReport(Boss, QuotedID, "Quoted Summary", "Summary", DetailID, "Region|A|Y|N", "Amount|N|N|Y")
        Page = Boss.Post("GenerateReport.aspx", "ReportID", SummaryID, "FilterID", "ALL",
            "ddFieldNames0", "Region", "ddOperators0", "=", "ddValues0", "Tom's ""Best"" & Co", "ddNumParams", "1")
        AssertInOrder(Page, "ddValues[0] = ""Tom\u0027s \""Best\"" & Co"";", "<B>Equals</B></FONT> Tom&#39;s &quot;Best&quot; &amp; Co", ">375.25<")
    End Sub

    Private Function Download(ByVal User As Browser, ByVal SourceID As String, ByVal ReportID As String, ByVal Format As String, ByVal Extension As String) As Byte()
        ' The file must be generated and the completion reported before DownloadReport.aspx has
        ' anything to send.
        Assert.Contains("Report Generation Complete.", ReportTests.Generate(User, SourceID, ReportID, "", Format))
        Dim Response = User.Fetch("DownloadReport.aspx")
        ' The attachment name is Generate's OutputFileName "Sales Out" plus the extension for the
        ' format.
        Assert.Equal("attachment; filename=""Sales Out" & Extension & """", Response.Content.Headers.GetValues("content-disposition").First())
        ' .Result blocks until the body is read, so the bytes are complete when returned.
        Return Response.Content.ReadAsByteArrayAsync().Result
    End Function

    Private Function Text(ByVal Bytes() As Byte) As String
        Return System.Text.Encoding.UTF8.GetString(Bytes)
    End Function

    <Fact>
    Public Sub ExcelFilesHoldTheReportAndNoTotalsWhenAsked()
        Dim SourceID As String = App.AddDataSource("Excel Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = ReportTests.SaveReport(Boss, SourceID, "Excel", "Detail", "NA", "Region|A|N|N", "Amount|A|N|Y")
        ' NPOI's HSSF reader opens the old binary XLS format, and only the first sheet is read.
        Dim Sheet = New HSSFWorkbook(New MemoryStream(Download(Boss, SourceID, ReportID, "Excel", ".XLS"))).GetSheetAt(0)
        Dim Cells As New List(Of String)
        ' LastRowNum is the index of the last row, so the loop includes it. Rows never written
        ' come back as Nothing and are skipped.
        For r As Integer = 0 To Sheet.LastRowNum
            If Sheet.GetRow(r) IsNot Nothing Then
                For Each Cell In Sheet.GetRow(r).Cells
                    Cells.Add(Cell.ToString())
                Next
            End If
        Next
        ' Amount is sorted ascending within each region here, so East shows 100.00 before 250.50.
        AssertInOrder(String.Join("|", Cells), "Excel Title", "East|100.00|East|250.50|North|50.00|West|75.25|West|300.00", "Grand Total:", "775.75")
        ' The amount cell in that row is written as a number, not as text.
        Assert.Equal(NPOI.SS.UserModel.CellType.Numeric, Sheet.GetRow(7).GetCell(1).CellType)
        Dim NoTotals = New HSSFWorkbook(New MemoryStream(Download(Boss, SourceID, ReportID, "ExcelNoTotal", ".XLS"))).GetSheetAt(0)
        ' Without totals the sheet ends at row index 11, and that last row holds no Grand Total.
        Assert.Equal(11, NoTotals.LastRowNum)
        Assert.DoesNotContain("Grand Total", String.Join("|", NoTotals.GetRow(NoTotals.LastRowNum).Cells))
        ' No XLS file is left in TEMP once the downloads are done.
        Assert.Empty(Directory.GetFiles(Path.Combine(App.Work, "web", "TEMP"), "*.XLS"))
    End Sub

    <Fact>
    Public Sub PdfFileIsMadeByHtmldoc()
        Dim SourceID As String = App.AddDataSource("Pdf Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = ReportTests.SaveReport(Boss, SourceID, "Pdf", "Detail", "NA", "Region|A|N|N", "Amount|N|N|Y")
        Assert.StartsWith("%PDF", Text(Download(Boss, SourceID, ReportID, "PDF", ".PDF")))
        ' a file that is not downloaded is removed before the next report
        Assert.Contains("Report Generation Complete.", ReportTests.Generate(Boss, SourceID, ReportID, "", "PDF"))
        Boss.Get("DeleteDownloadReport.aspx")
        ' Files starting with { are the generated outputs. An empty join of their extensions means
        ' DeleteDownloadReport removed the PDF that was never downloaded.
        Assert.Equal("", String.Join(",", Directory.GetFiles(Path.Combine(App.Work, "web", "TEMP"), "{*").Select(AddressOf Path.GetExtension)))
    End Sub

    <Fact>
    Public Sub CsvXmlAndHtmlFilesHoldTheRows()
        Dim SourceID As String = App.AddDataSource("Text Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = ReportTests.SaveReport(Boss, SourceID, "Text", "Detail", "NA", "Region|A|N|N", "Amount|A|N|Y")
        ' CSV writes numbers without fixed decimals, such as 250.5, while the HTML output keeps
        ' two.
        AssertInOrder(Text(Download(Boss, SourceID, ReportID, "CSV", ".CSV")), "East", "100", "East", "250.5", "West", "300")
        AssertInOrder(Text(Download(Boss, SourceID, ReportID, "XML", ".XML")), "<Region>East</Region>", "<Amount>100", "<Region>West</Region>", "<Amount>300")
        AssertInOrder(Text(Download(Boss, SourceID, ReportID, "HTML", ".HTM")), ".ReportTable", ">East<", ">100.00<", ">West<", ">300.00<", ">775.75<")
    End Sub

    <Fact>
    Public Sub BaseFilterWithADateLimitsTheReport()
        Dim SourceID As String = App.AddDataSource("Dated Sales")
        App.AddUser("jill")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        ' Boss opening jill's base filter creates the row that the next line saves with a January
        ' date range.
        Boss.Get("FilterEditor.aspx?FilterType=B&UserID=jill&DataSourceID=" & Net.WebUtility.UrlEncode(SourceID))
        FilterTests.SaveFilter(Boss, SourceID, "Base Filter", "B", AppFixture.Sql("SELECT FilterID FROM Filter WHERE UserID='jill'"), "|SaleDate|Is Between|01/01/2024,01/31/2024|D")
        Dim Jill As Browser = Browser.LogOn(App.Port, "jill", "admin")
        Dim ReportID As String = ReportTests.SaveReport(Jill, SourceID, "January", "Detail", "NA", "Region|A|N|N", "Amount|N|N|Y")
        ' Only January sales remain: East 100.00 plus West 75.25 gives 175.25.
        AssertInOrder(ReportTests.Generate(Jill, SourceID, ReportID, "", "ViewPrint"), ">East<", ">100.00<", ">West<", ">75.25<", ">175.25<")
    End Sub

    <Fact>
    Public Sub FilterMatchingNothingSaysSo()
        Dim SourceID As String = App.AddDataSource("Empty Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = ReportTests.SaveReport(Boss, SourceID, "Nothing", "Detail", "NA", "Region|A|N|N")
        FilterTests.SaveFilter(Boss, SourceID, "South", "U", "NEW", "|Region|Equals|South|A")
        ' A filter matching no rows yields a message rather than an empty report.
        Assert.Contains("There were no matching records for the report using the Filter(s)", ReportTests.Generate(Boss, SourceID, ReportID, FilterID("South"), "ViewPrint"))
    End Sub
End Class
