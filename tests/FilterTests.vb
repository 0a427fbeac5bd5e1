Imports System.Net

''' <summary>
''' xUnit runs the tests of one named collection one after another rather than in parallel, and the
''' constructor receives the AppFixture that the collection provides.
''' </summary>
<Collection("App")>
Public Class FilterTests
    ''' <summary>
    ''' The fixture gives the server's port, adds data sources and users, and runs SQL. Several
    ''' lookups here read the Filter table by FilterName alone, so every name looked up that way
    ''' must be saved by one test only.
    ''' </summary>
    Private ReadOnly App As AppFixture

    Public Sub New(ByVal App As AppFixture)
        Me.App = App
    End Sub

    ' Posts SaveFilter.aspx as the editor does; each row is "conjunction|column|operator|values|data type".
    Public Shared Function SaveFilter(ByVal User As Browser, ByVal SourceID As String, ByVal Name As String, ByVal FilterType As String,
                                      ByVal FilterID As String, ParamArray Rows() As String) As String
        ' Flat name/value pairs for Post. NumFilters tells the page how many indexed rows follow,
        ' and Rows.Length goes in as its text, for example "3" for three rows.
        Dim Fields As New List(Of String) From {"DataSourceID", SourceID, "FilterType", FilterType, "FilterID", FilterID, "FilterName", Name, "NumFilters", Rows.Length}
        For n As Integer = 0 To Rows.Length - 1
            ' Only pipes split a row, so a value list such as "50,300" keeps its comma. A row with
            ' fewer than four pipes fails at Part(4). The first row's conjunction is empty, as in
            ' "|Region|Equals|East|A".
            Dim Part() As String = Rows(n).Split("|"c)
            ' Row 1 given as "and|Amount|Is Between|50,300|N" becomes FilterConjunction1=and,
            ' FilterField1=Amount, FilterOperator1=Is Between, FilterParameters1=50,300 and
            ' FilterFieldType1=N.
            Fields.AddRange({"FilterConjunction" & n, Part(0), "FilterField" & n, Part(1), "FilterOperator" & n, Part(2), "FilterParameters" & n, Part(3), "FilterFieldType" & n, Part(4)})
        Next
        ' The reply page is returned unchecked, so each caller asserts for itself whether the save
        ' worked, as the bad-date case needs.
        Return User.Post("SaveFilter.aspx", Fields.ToArray())
    End Function

    Private Function FilterColumns(ByVal Name As String) As String
        ' The name is spliced into a quoted SQL literal, so callers pass names without
        ' apostrophes. The three columns come back joined by tabs in the order selected.
        Return AppFixture.Sql("SELECT WHEREClause,FilterDescriptionTextOnly,FilterDescription FROM Filter WHERE FilterName='" & Name & "'")
    End Function

    <Fact>
    Public Sub SavedFilterHoldsItsConditionsAndTheirSql()
        Dim SourceID As String = App.AddDataSource("Filter Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        ' Three rows cover the three data types: text Equals (A), number Is Between (N) and date
        ' Equals (D), joined by "and" then "or".
        Dim Page As String = SaveFilter(Boss, SourceID, "Big East", "U", "NEW", "|Region|Equals|East|A", "and|Amount|Is Between|50,300|N", "or|SaleDate|Equals|03/05/2024|D")
        ' A new filter's reply opens a message box whose callback begins with SaveFilterAs, unlike
        ' the reply to an overwrite in the next test.
        Assert.Contains("showMessageBox('Your Filter has been saved with the name <B>Big East</B>','SaveFilterAs;{", Page)
        ' Expected tab-joined columns are the SQL, the plain description and the marked-up
        ' description. Text values are quoted, number bounds are bare, and the date shows in the
        ' SQL as written here rather than as the entered date. The plain description ends with a
        ' space after the last value.
        Assert.Equal("Region = 'East' and Amount BETWEEN 50 AND 300 or SaleDate = @@@" & vbTab &
            "Region Equals East and Amount Is Between 50 and 300 or SaleDate Equals 03/05/2024 " & vbTab &
            "<FONT COLOR=#000060><B>Region</B></FONT> <FONT COLOR=Teal><B>Equals</B></FONT> East and <FONT COLOR=#000060><B>Amount</B></FONT> " &
            "<FONT COLOR=Teal><B>Is Between</B></FONT> 50 and 300 or <FONT COLOR=#000060><B>SaleDate</B></FONT> <FONT COLOR=Teal><B>Equals</B></FONT> 03/05/2024",
            FilterColumns("Big East"))
        ' Counting rows that have a positive FilterNumber and a conjunction gives 2 of the 3 rows.
        ' This shows the first row is stored without either.
        Assert.Equal("2", AppFixture.Sql("SELECT COUNT(*) FROM FilterDetail d JOIN Filter f ON f.FilterID=d.FilterID WHERE FilterName='Big East' AND FilterNumber>0 AND Conjunction IN ('and','or')"))
        ' The new filter is listed in the editor's script as a quoted assignment, and on the
        ' report selection page as element text.
        Assert.Contains("= 'Big East';", Boss.Get("FilterEditor.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID)))
        Assert.Contains(">Big East<", Boss.Get("SelectReport.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID)))

        ' values stand as text: in the SQL, a number column's word is quoted; in the description, markup is encoded
        SaveFilter(Boss, SourceID, "Words", "U", "NEW", "|Region|Equals|R&D|A", "and|Quantity|Equals|two|N")
        ' "two" is quoted even though Quantity is typed N, so a word in a number column never
        ' reaches the SQL bare.
        Assert.Equal("Region = 'R&D' and Quantity = 'two'", AppFixture.Sql("SELECT WHEREClause FROM Filter WHERE FilterName='Words'"))
        Assert.Contains("<B>Equals</B></FONT> R&amp;D and", AppFixture.Sql("SELECT FilterDescription FROM Filter WHERE FilterName='Words'"))
    End Sub

    <Fact>
    Public Sub SavingAgainOverwritesSaveAsMakesANewFilterAndABadDateSavesNothing()
        Dim SourceID As String = App.AddDataSource("Overwrite Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        SaveFilter(Boss, SourceID, "Mine", "U", "NEW", "|Region|Equals|East|A")
        Dim FilterID As String = AppFixture.Sql("SELECT FilterID FROM Filter WHERE FilterName='Mine'")
        ' Sending the existing FilterID with the same name overwrites that row. The reply names
        ' the filter and has an empty callback rather than SaveFilterAs.
        Assert.Contains("The Filter <B>Mine</B> has been saved.','',true)", SaveFilter(Boss, SourceID, "Mine", "U", FilterID, "|Region|Equals|West|A"))
        Assert.Equal("Region = 'West'", AppFixture.Sql("SELECT WHEREClause FROM Filter WHERE FilterName='Mine'"))
        ' The FilterID of "Mine" is sent with a different name, which saves a new filter and
        ' leaves "Mine" as it is.
        SaveFilter(Boss, SourceID, "Mine Too", "U", FilterID, "|Region|Begins With|No|A")
        ' Begins With turns into LIKE with a trailing %, so "No" becomes 'No%'.
        Assert.Equal("Region LIKE 'No%'", AppFixture.Sql("SELECT WHEREClause FROM Filter WHERE FilterName='Mine Too'"))
        ' Two rows, not three: the overwrite added none and the differently named save added one.
        Assert.Equal("2", AppFixture.Sql("SELECT COUNT(*) FROM Filter WHERE DataSourceID='" & SourceID & "'"))
        ' Month 13 and day 45 are refused by the date check. The next line shows that nothing is
        ' stored.
        Assert.Contains("<B>13/45/2024</B> is an invalid value for a Date", SaveFilter(Boss, SourceID, "Bad", "U", "NEW", "|SaleDate|Equals|13/45/2024|D"))
        Assert.Equal("0", AppFixture.Sql("SELECT COUNT(*) FROM Filter WHERE FilterName='Bad'"))
    End Sub

    <Fact>
    Public Sub RenamedAndDeletedFilter()
        Dim SourceID As String = App.AddDataSource("Rename Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        SaveFilter(Boss, SourceID, "Old Name", "U", "NEW", "|Region|Equals|East|A")
        Dim FilterID As String = AppFixture.Sql("SELECT FilterID FROM Filter WHERE FilterName='Old Name'")
        ' The rename reply ends with a callback naming RenameFilter and the ID.
        Assert.Contains("'RenameFilter;" & FilterID & "',true)", Boss.Post("RenameFilter.aspx", "FilterID", FilterID, "NewFilterName", "New Name"))
        Assert.Equal("New Name", AppFixture.Sql("SELECT FilterName FROM Filter WHERE FilterID='" & FilterID & "'"))
        ' a name with an apostrophe stays inside the pages' script strings
        Boss.Post("RenameFilter.aspx", "FilterID", FilterID, "NewFilterName", "Bob's")
        ' After the rename, the raw name with its apostrophe must not appear anywhere in the
        ' editor page, including inside its script strings.
        Assert.DoesNotContain("Bob's", Boss.Get("FilterEditor.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID) & "&FilterID=" & WebUtility.UrlEncode(FilterID)))
        Dim Page As String = Boss.Post("DeleteFilter.aspx", "FilterID", FilterID)
        Assert.Contains("'DeleteFilter;" & FilterID & "',true)", Page)
        ' On the delete page the name is HTML-encoded, so the apostrophe shows as &#39; and never
        ' raw.
        Assert.Contains("Bob&#39;s", Page)
        Assert.DoesNotContain("Bob's", Page)
        ' Both the Filter row and its FilterDetail rows are gone, giving "0" tab "0".
        Assert.Equal("0" & vbTab & "0", AppFixture.Sql("SELECT (SELECT COUNT(*) FROM Filter WHERE FilterID='" & FilterID & "'),(SELECT COUNT(*) FROM FilterDetail WHERE FilterID='" & FilterID & "')"))
    End Sub

    <Fact>
    Public Sub NumberIsOneOfGivesAnInList()
        Dim SourceID As String = App.AddDataSource("List Sales")
        SaveFilter(Browser.LogOn(App.Port, "boss", "admin"), SourceID, "Some", "U", "NEW", "|Region|Is One Of|East,North|A", "and|Quantity|Is One Of|1,2|N")
        ' For Is One Of, each text value is quoted separately while number values stay bare inside
        ' IN.
        Assert.Equal("Region IN ('East','North') and Quantity IN (1,2)", AppFixture.Sql("SELECT WHEREClause FROM Filter WHERE FilterName='Some'"))
    End Sub

    <Fact>
    Public Sub LookupListGivesTheColumnsValues()
        ' The table lives in the data database and is emptied before the insert, so a rerun starts
        ' from the same three rows. West is inserted before East to show that the page sorts.
        AppFixture.Sql("CREATE TABLE IF NOT EXISTS SalesLookup (ColumnName VARCHAR(50), LookupValue VARCHAR(50)); DELETE FROM SalesLookup;" &
            "INSERT INTO SalesLookup VALUES ('Region','West'),('Region','East'),('Quantity','1')", AppFixture.DataDatabase)
        Dim SourceID As String = App.AddDataSource("Lookup Sales")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        ' The Callback value is echoed as a call on window.parent once the list loads.
        Dim Page As String = Boss.Get("GetLookupList.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID) & "&FieldName=Region&Callback=lookupListLoaded(0)")
        Assert.Contains("window.parent.lookupListLoaded(0);", Page)
        ' Only Region's values are listed, East before West, and the Quantity row is left out.
        Assert.Contains("<TABLE ID=Recordset1 BORDER=1>" & vbCrLf & "<TR>" & vbCrLf & "<TH>Region</TH>" & vbCrLf & "</TR>" & vbCrLf &
            "<TR><TD>East</TD></TR>" & vbCrLf & "<TR><TD>West</TD></TR>" & vbCrLf & "</TABLE>", Page)
        ' Leaving out FieldName yields a one-row table of Error and NoFieldName instead of values.
        Assert.Contains("<TD>Error</TD>" & vbCrLf & "<TD>NoFieldName</TD>", Boss.Get("GetLookupList.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID) & "&Callback=x()"))
        ' the field name is shown as text, and the callback is only a call of a function of the editor
        Page = Boss.Get("GetLookupList.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID) & "&FieldName=R%26D&Callback=window.close()")
        Assert.Contains("<TH>R&amp;D</TH>", Page)
        Assert.DoesNotContain("window.close()", Page)
    End Sub

    <Fact>
    Public Sub SentFilterIsCopiedToTheOtherUser()
        Dim SourceID As String = App.AddDataSource("Send Filter Sales")
        App.AddUser("fred")
        ' With AllDataSources set to "N", gina may use only the data sources listed for her in
        ' UserDataSource.
        App.AddUser("gina", AllDataSources:="N")
        ' Gina's only grant is an ID other than SourceID, so she may not receive this filter.
        AppFixture.Sql("INSERT INTO UserDataSource VALUES ('gina','{ELSEWHERE}')")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        SaveFilter(Boss, SourceID, "Shared", "U", "NEW", "|Region|Equals|East|A")
        Dim FilterID As String = AppFixture.Sql("SELECT FilterID FROM Filter WHERE FilterName='Shared'")
        ' An ampersand in fred's display name checks how the recipient list encodes names.
        AppFixture.Sql("UPDATE Users SET Name='Fred & Sons' WHERE UserID='fred'")
        ' The first post to SendTo.aspx only shows the form with its list of recipients.
        Dim Page As String = Boss.Post("SendTo.aspx", "SendToType", "F", "DataSourceID", SourceID, "SendToID", FilterID, "Name", "Shared")
        Assert.Contains("NAME=SendToUserID", Page)
        Assert.Contains(">Fred &amp; Sons (fred)<", Page)
        ' Index 9 holds the value of Name and index 11 the value of SendToUserID. The later steps
        ' swap those two entries in place.
        Dim Send() As String = {"SendToType", "F", "DataSourceID", SourceID, "SendToID", FilterID, "OriginalName", "Shared", "Name", "For Fred", "SendToUserID", "fred"}
        Assert.Contains("has been sent to user <B>fred</B>", Boss.Post("SendToResults.aspx", Send))
        ' The copy owned by fred keeps the WHERE clause and its single detail row.
        Assert.Equal("Region = 'East'" & vbTab & "1", AppFixture.Sql("SELECT WHEREClause,(SELECT COUNT(*) FROM FilterDetail d WHERE d.FilterID=f.FilterID) FROM Filter f WHERE UserID='fred' AND FilterName='For Fred'"))
        ' Sending again under the same name to the same user is refused.
        Assert.Contains("already has a Filter named <B>'For Fred'</B>", Boss.Post("SendToResults.aspx", Send))
        Send(11) = "gina"
        Assert.Contains("is not authorized to access the Data Source", Boss.Post("SendToResults.aspx", Send))
        ' a user who may use listed data sources only, and has none
        App.AddUser("kate", AllDataSources:="N")
        Send(11) = "kate"
        Assert.Contains("is not authorized to access the Data Source", Boss.Post("SendToResults.aspx", Send))

        ' The new name and the switch back to fred give a copy whose name shows encoded in the
        ' message. A second identical send is then refused by that name.
        Send(9) = "Fred & Co"
        Send(11) = "fred"
        Assert.Contains("with the name <B>'Fred &amp; Co'</B>", Boss.Post("SendToResults.aspx", Send))
        Assert.Contains("already has a Filter named <B>'Fred &amp; Co'</B>", Boss.Post("SendToResults.aspx", Send))
    End Sub

    <Fact>
    Public Sub BaseFilterLimitsTheUsersReports()
        Dim SourceID As String = App.AddDataSource("Base Sales")
        App.AddUser("hank")
        Dim Boss As Browser = Browser.LogOn(App.Port, "boss", "admin")
        ' Opening the editor for hank's base filter creates the Filter row that the next line
        ' reads.
        Boss.Get("FilterEditor.aspx?FilterType=B&UserID=hank&DataSourceID=" & WebUtility.UrlEncode(SourceID))
        Dim FilterID As String = AppFixture.Sql("SELECT FilterID FROM Filter WHERE UserID='hank' AND FilterType='B'")
        ' The base filter is saved through the same page, with FilterType B and the ID just
        ' created.
        Assert.Contains("has been saved", SaveFilter(Boss, SourceID, "Base Filter", "B", FilterID, "|Region|Equals|West|A"))
        ' the description, in a script string
        Assert.Contains("<B>Region</B></FONT> <FONT COLOR=Teal><B>Equals</B></FONT> West".Replace("<", "\u003c").Replace(">", "\u003e"), Boss.Get("ViewEditBaseFilters.aspx?UserID=hank"))

        Dim Hank As Browser = Browser.LogOn(App.Port, "hank", "admin")
        ' Hank's own report, run on (All Data), still shows only West rows because his base filter
        ' is applied. That is why 300.00 is present and East absent.
        Dim ReportID As String = ReportTests.SaveReport(Hank, SourceID, "Regions", "Detail", "NA", "Region|A|N|N", "Amount|N|N|Y")
        Dim Report As String = ReportTests.Generate(Hank, SourceID, ReportID, "", "ViewPrint")
        Assert.Contains("300.00", Report)
        Assert.DoesNotContain("East", Report)

        ' a user neither opens nor saves the base filter of another
        Hank.Get("FilterEditor.aspx?FilterType=B&UserID=boss&DataSourceID=" & WebUtility.UrlEncode(SourceID))
        ' Hank opening boss's base filter creates no row, unlike boss opening hank's.
        Assert.Equal("0", AppFixture.Sql("SELECT COUNT(*) FROM Filter WHERE UserID='boss' AND FilterType='B'"))
        SaveFilter(Boss, SourceID, "Boss Only", "U", "NEW", "|Region|Equals|East|A")
        Dim BossFilterID As String = AppFixture.Sql("SELECT FilterID FROM Filter WHERE FilterName='Boss Only'")
        ' Hank tries to save with boss's filter ID and then with his own base filter ID. The check
        ' below shows neither save changed anything.
        SaveFilter(Hank, SourceID, "Base Filter", "B", BossFilterID, "|Region|Equals|North|A")
        SaveFilter(Hank, SourceID, "Base Filter", "B", FilterID, "|Region|Equals|North|A")
        ' FilterType descending puts U before B, so boss's East filter comes before hank's West
        ' filter, with rows joined by a line feed.
        Assert.Equal("Region = 'East'" & vbLf & "Region = 'West'", AppFixture.Sql("SELECT WHEREClause FROM Filter WHERE FilterID IN ('" & BossFilterID & "','" & FilterID & "') ORDER BY FilterType DESC"))

        ' the base filters page shows a user ID, a name and a description as they are
        App.AddUser("q&a")
        Boss.Get("FilterEditor.aspx?FilterType=B&UserID=q%26a&DataSourceID=" & WebUtility.UrlEncode(SourceID))
        ' The doubled apostrophe is the SQL escape, so the stored description is Rep's Region.
        AppFixture.Sql("UPDATE DataSourceColumns SET Description='Rep''s Region' WHERE DataSourceID='" & SourceID & "' AND ColumnName='Region'")
        SaveFilter(Boss, SourceID, "Base Filter", "B", AppFixture.Sql("SELECT FilterID FROM Filter WHERE UserID='q&a'"), "|Region|Equals|West|A")
        Dim Page As String = Boss.Get("ViewEditBaseFilters.aspx?UserID=q%26a")
        Assert.Contains("q&amp;a (q&amp;a)</B>", Page)
        Assert.Contains("VALUE='q&amp;a'", Page)
        Assert.Contains("Rep\u0027s Region", Page)
    End Sub
End Class
