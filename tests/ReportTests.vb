Imports System.Net

''' <summary>
''' xUnit runs this named collection's tests one after another, and the constructor receives its
''' AppFixture.
''' </summary>
<Collection("App")>
Public Class ReportTests
    Private ReadOnly App As AppFixture

    Public Sub New(ByVal App As AppFixture)
        Me.App = App
    End Sub

    ' Posts SaveReport.aspx as the designer does; each column is "column|order by|group by Y/N|total Y/N".
    ' Returns the report's ID.
    Public Shared Function SaveReport(ByVal User As Browser, ByVal SourceID As String, ByVal Name As String, ByVal ReportType As String,
                                      ByVal DrillDownToID As String, ParamArray Columns() As String) As String
        ' ReportID is always NEW, so whether a save replaces a report depends on the name, as the
        ' overwrite test shows. The title and subtitle come from the name, so "Amounts" gives
        ' "Amounts Title" and "Sub Amounts".
        Dim Fields As New List(Of String) From {"DataSourceID", SourceID, "ReportID", "NEW", "ReportType", ReportType, "ReportName", Name,
            "ReportTitle", Name & " Title", "ReportSubTitle", "Sub " & Name, "DrillDownToID", DrillDownToID, "NumReportFields", Columns.Length}
        For n As Integer = 0 To Columns.Length - 1
            Dim Part() As String = Columns(n).Split("|"c)
            ' Only "Y" becomes "true" after Boolean.ToString is lowercased. Any other letter gives
            ' "false".
            Fields.AddRange({"ReportField" & n, Part(0), "ReportFieldsOrderBy" & n, Part(1),
                "ReportFieldsGroupBy" & n, (Part(2) = "Y").ToString.ToLower, "ReportFieldsTotal" & n, (Part(3) = "Y").ToString.ToLower})
        Next
        Dim Page As String = User.Post("SaveReport.aspx", Fields.ToArray())
        ' A failed save throws with the whole reply page as the message, so tests fail there
        ' rather than at the lookup.
        If Not Page.Contains("has been saved") Then Throw New Exception(Page)
        ' The ID is found by name within the data source, so a name must be unique per source.
        Return AppFixture.Sql("SELECT ReportID FROM Report WHERE ReportName='" & Name & "' AND DataSourceID='" & SourceID & "'")
    End Function

    ' Posts GenerateReport.aspx as the Generate Reports screen does; no filter means (All Data).
    Public Shared Function Generate(ByVal User As Browser, ByVal SourceID As String, ByVal ReportID As String, ByVal FilterIDs As String,
                                    ByVal Format As String, ParamArray More() As String) As String
        ' An empty filter list is sent as ALL, which the page shows as (All Data). Several IDs go
        ' comma-joined.
        Dim Fields As New List(Of String) From {"DataSourceID", SourceID, "ReportID", ReportID, "FilterID", If(FilterIDs = "", "ALL", FilterIDs),
            "OutputFormat", Format, "OutputFileName", "Sales Out"}
        ' Extra name/value pairs are appended after the standard fields unchanged.
        Fields.AddRange(More)
        Return User.Post("GenerateReport.aspx", Fields.ToArray())
    End Function

    Private Function Clauses(ByVal ReportID As String) As String
        ' Columns come back tab-joined in this order: select, group by, order by, flag, drill-down
        ' target.
        Return AppFixture.Sql("SELECT SELECTClause,GROUPBYClause,ORDERBYClause,DetailSummaryFlag,DrillDownToID FROM Report WHERE ReportID='" & ReportID & "'")
    End Function

    <Fact>
    Public Sub DetailReportIsSavedWithItsClausesAndListed()
        Dim SourceID As String = App.AddDataSource("Design Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = SaveReport(Boss, SourceID, "Sales List", "Detail", "NA", "Region|A|N|N", "SaleDate|N|N|N", "Amount|D|N|Y")
        ' The GROUP BY clause is empty, ORDER BY lists only columns not marked N, the flag is D
        ' and the drill-down is NA.
        Assert.Equal("Region,SaleDate,Amount" & vbTab & vbTab & "ORDER BY Region ASC,Amount DESC" & vbTab & "D" & vbTab & "NA", Clauses(ReportID))
        ' Each detail row becomes its number, column, order and total flag, with rows joined by a
        ' line feed.
        Assert.Equal("0 Region A N" & vbLf & "1 SaleDate N N" & vbLf & "2 Amount D Y",
            AppFixture.Sql("SELECT CONCAT_WS(' ',ColumnNumber,ColumnName,OrderBy,Total) FROM ReportDetail WHERE ReportID='" & ReportID & "' ORDER BY ColumnNumber"))
        Assert.Contains("= 'Sales List';", Boss.Get("ReportDesigner.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID)))
        Assert.Contains(">Sales List<", Boss.Get("SelectReport.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID)))
    End Sub

    <Fact>
    Public Sub SummaryReportSumsCountsGroupsAndDrillsDown()
        Dim SourceID As String = App.AddDataSource("Summary Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim DetailID As String = SaveReport(Boss, SourceID, "Details", "Detail", "NA", "Region|N|N|N", "Amount|N|N|N")
        Dim ReportID As String = SaveReport(Boss, SourceID, "By Region", "Summary", DetailID, "Region|A|Y|N", "Amount|N|N|Y", "RecordCount|N|N|Y")
        ' Totaled columns become SUM with their own alias and RecordCount becomes COUNT(*). The
        ' flag is S and the drill-down holds the detail report's ID.
        Assert.Equal("Region,SUM(Amount) AS Amount,COUNT(*) AS RecordCount" & vbTab & "GROUP BY Region" & vbTab & "ORDER BY Region ASC" & vbTab & "S" & vbTab & DetailID, Clauses(ReportID))
    End Sub

    <Fact>
    Public Sub SavingAgainOverwritesAndSaveAsMakesANewReport()
        Dim SourceID As String = App.AddDataSource("Overwrite Report Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = SaveReport(Boss, SourceID, "Mine", "Detail", "NA", "Region|N|N|N")
        ' Saving NEW under an existing name returns the same ID and replaces its columns.
        Assert.Equal(ReportID, SaveReport(Boss, SourceID, "Mine", "Detail", "NA", "Amount|A|N|N", "Region|N|N|N"))
        Assert.Equal("Amount,Region", AppFixture.Sql("SELECT SELECTClause FROM Report WHERE ReportID='" & ReportID & "'"))
        Assert.NotEqual(ReportID, SaveReport(Boss, SourceID, "Mine Too", "Detail", "NA", "Region|N|N|N"))
        Assert.Equal("2", AppFixture.Sql("SELECT COUNT(*) FROM Report WHERE DataSourceID='" & SourceID & "'"))

        ' a save that fails, here on a title too long for its column, keeps the report it would replace
        Assert.Contains("An error occurred when saving the Report.", Boss.Post("SaveReport.aspx", "DataSourceID", SourceID, "ReportID", ReportID,
            "ReportType", "Detail", "ReportName", "Mine", "ReportTitle", New String("x"c, 300), "ReportSubTitle", "", "DrillDownToID", "NA",
            "NumReportFields", "1", "ReportField0", "Quantity", "ReportFieldsOrderBy0", "N", "ReportFieldsGroupBy0", "false", "ReportFieldsTotal0", "false"))
        Assert.Equal("Amount,Region" & vbTab & "2", AppFixture.Sql("SELECT SELECTClause,(SELECT COUNT(*) FROM ReportDetail d WHERE d.ReportID=r.ReportID) FROM Report r WHERE ReportID='" & ReportID & "'"))
    End Sub

    <Fact>
    Public Sub RenamedAndDeletedReport()
        Dim SourceID As String = App.AddDataSource("Rename Report Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = SaveReport(Boss, SourceID, "Old Report", "Detail", "NA", "Region|N|N|N")
        Dim SummaryID As String = SaveReport(Boss, SourceID, "Summary", "Summary", ReportID, "Region|N|Y|N")
        Assert.Contains("'RenameReport;" & ReportID & "',true)", Boss.Post("RenameReport.aspx", "ReportID", ReportID, "NewReportName", "New Report"))
        Assert.Equal("New Report", AppFixture.Sql("SELECT ReportName FROM Report WHERE ReportID='" & ReportID & "'"))
        ' another user's report is not theirs to rename
        App.AddUser("lena")
        ' To another user the report does not exist, and its name stays unchanged.
        Assert.Contains("could not be found", Browser.LogOn(App.Port, "lena", "admin").Post("RenameReport.aspx", "ReportID", ReportID, "NewReportName", "Taken"))
        Assert.Equal("New Report", AppFixture.Sql("SELECT ReportName FROM Report WHERE ReportID='" & ReportID & "'"))
        Boss.Post("RenameReport.aspx", "ReportID", ReportID, "NewReportName", "Bob's Report")
        Dim Page As String = Boss.Post("DeleteReport.aspx", "ReportID", ReportID)
        Assert.Contains("'DeleteReport;" & ReportID & "',true)", Page)
        Assert.DoesNotContain("Bob's", Page)
        ' Deleting the detail report removes its rows and resets the summary's drill-down to NA.
        Assert.Equal("0" & vbTab & "0" & vbTab & "NA", AppFixture.Sql("SELECT (SELECT COUNT(*) FROM Report WHERE ReportID='" & ReportID & "')," &
            "(SELECT COUNT(*) FROM ReportDetail WHERE ReportID='" & ReportID & "'),(SELECT DrillDownToID FROM Report WHERE ReportID='" & SummaryID & "')"))
    End Sub

    <Fact>
    Public Sub SentReportIsCopiedToTheOtherUser()
        Dim SourceID As String = App.AddDataSource("Send Report Sales")
        App.AddUser("ivy")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim ReportID As String = SaveReport(Boss, SourceID, "Shared Report", "Detail", "NA", "Region|A|N|N", "Amount|N|N|Y")
        ' Index 9 holds the new name and index 11 the recipient.
        Dim Send() As String = {"SendToType", "R", "DataSourceID", SourceID, "SendToID", ReportID, "OriginalName", "Shared Report", "Name", "For Ivy", "SendToUserID", "ivy"}
        Assert.Contains("has been sent to user <B>ivy</B>", Boss.Post("SendToResults.aspx", Send))
        ' The copy owned by ivy keeps the select clause and both detail rows.
        Assert.Equal("Region,Amount" & vbTab & "2", AppFixture.Sql("SELECT SELECTClause,(SELECT COUNT(*) FROM ReportDetail d WHERE d.ReportID=r.ReportID) FROM Report r WHERE UserID='ivy' AND ReportName='For Ivy'"))
        ' A second send under the same name is refused.
        Assert.Contains("already has a Report named <B>'For Ivy'</B>", Boss.Post("SendToResults.aspx", Send))
    End Sub
End Class
