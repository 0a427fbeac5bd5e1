Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Every test class in the "App" collection shares one AppFixture, that is one running copy of the
''' program and one test database, and xUnit runs the collection's tests one after another. Each
''' test therefore works on users, data sources and tables whose names no other test uses, and it
''' leaves behind rows that later tests may see.
''' </summary>
<Collection("App")>
Public Class AdminTests
    Private ReadOnly App As AppFixture

    Public Sub New(ByVal App As AppFixture)
        Me.App = App
    End Sub

    <Fact>
    Public Sub AddedUserLogsOnWithTheInitialPassword()
        Dim Admin As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim Page As String = Admin.Post("AddNewUserResults.aspx", "UserID", "Carol", "Name", "Carol Smith", "SecurityLevel", "U")
        ' The new user's generated password is read from the red text of the results page. If that
        ' markup changes, the match is empty and the logon below fails, not this line.
        Dim Password As String = Regex.Match(Page, "initial password for this new user is: &nbsp; <FONT COLOR=Red SIZE=\+1>(\w+)</FONT>").Groups(1).Value
        ' Sql returns the columns tab-separated, so this checks the stored name, the level "U" and
        ' that the user starts active ("Y").
        Assert.Equal("Carol Smith" & vbTab & "U" & vbTab & "Y", AppFixture.Sql("SELECT Name,SecurityLevel,Active FROM Users WHERE UserID='carol'"))
        ' A fresh browser logs on as the new user, and the initial password is accepted but leads
        ' straight to the expired-password page.
        Assert.Contains("*** Your Password Has Expired ***", New Browser(App.Port).Post("Logon.aspx", "UserID", "carol", "Password", Password))
        Assert.Contains("already exists", Admin.Post("AddNewUserResults.aspx", "UserID", "carol", "Name", "Other", "SecurityLevel", "U"))
        ' An ampersand in both the ID and the name checks that the page HTML-encodes them in text
        ' (&amp;) and URL-encodes the ID in the edit link (%26). The duplicate check below is then
        ' run on the raw ID.
        Page = Admin.Post("AddNewUserResults.aspx", "UserID", "R&D", "Name", "Tom & Jerry", "SecurityLevel", "U")
        Assert.Contains("User 'Tom &amp; Jerry' has been added with the User ID 'R&amp;D'.", Page)
        Assert.Contains("ViewEditUsers.aspx?UserID=R%26D'", Page)
        Assert.Contains("The User ID R&amp;D already exists.", Admin.Post("AddNewUserResults.aspx", "UserID", "R&D", "Name", "Other", "SecurityLevel", "U"))
        ' AddUser's default level "U" gives an ordinary user, whom the administrators' page must
        ' refuse.
        App.AddUser("plain")
        Assert.Contains("You do not have permissions to access this page.", Browser.LogOn(App.Port, "plain", "admin").Get("AddNewUser.aspx"))
    End Sub

    <Fact>
    Public Sub EditedUserChangesAreSeenInTheFormAtLogonAndInTheirDataSources()
        Dim SourceID As String = App.AddDataSource("Edit Users Sales")
        AppFixture.Sql("CREATE TABLE Payroll (Employee VARCHAR(20), Salary INT)", AppFixture.DataDatabase)
        ' The second data source sits on a Payroll table of its own, so its column Salary can only
        ' appear if the restriction below leaks.
        Dim OtherID As String = App.AddDataSource("Edit Users Other", "Payroll")
        App.AddUser("dave")
        Dim Admin As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Assert.Contains("(dave)", Admin.Get("ViewEditUsers.aspx"))
        ' Active and NewPassword are left out, as an unticked checkbox and an empty field would
        ' be. The user is thereby made inactive, so even the unchanged password "admin" is
        ' refused.
        Admin.Post("ViewEditUsersResults.aspx", "UserID", "dave", "NewName", "Dave Jones", "SecurityLevel", "U")
        Assert.Contains("*** Invalid Logon ***", New Browser(App.Port).Post("Logon.aspx", "UserID", "dave", "Password", "admin"))

        ' Reactivates dave with password "d4ve" and lists only the first data source. Afterwards
        ' dave sees that source and not the other, whether by list or by asking for its ID
        ' outright.
        Assert.Contains("has been updated", Admin.Post("ViewEditUsersResults.aspx", "UserID", "dave", "NewName", "Dave Jones",
            "SecurityLevel", "U", "Active", "on", "NewPassword", "d4ve", "DataSourceList", SourceID))
        Dim Form As String = Admin.Post("ViewEditUsers.aspx", "UserID", "dave")
        Assert.Contains("VALUE='Dave Jones'", Form)
        ' The edit form must show the stored name and mark the one granted data source as
        ' selected.
        Assert.Contains("<OPTION VALUE='" & SourceID & "' SELECTED>", Form)
        Dim Dave As Browser = Browser.LogOn(App.Port, "dave", "d4ve")
        Dim Designer As String = Dave.Get("ReportDesigner.aspx")
        Assert.Contains("Edit Users Sales", Designer)
        Assert.DoesNotContain("Edit Users Other", Designer)
        ' nor the columns of another data source when its ID is asked for
        Assert.DoesNotContain("Salary", Dave.Get("ReportDesigner.aspx?DataSourceID=" & WebUtility.UrlEncode(OtherID)))
        Assert.DoesNotContain("Salary", Dave.Get("FilterEditor.aspx?DataSourceID=" & WebUtility.UrlEncode(OtherID)))

        ' An apostrophe and an ampersand in the name must come back encoded in the single-quoted
        ' form value, in the user list and in the heading of dave's main page.
        Admin.Post("ViewEditUsersResults.aspx", "UserID", "dave", "NewName", "Dave O'Brien & Co", "SecurityLevel", "U", "Active", "on", "DataSourceList", SourceID)
        Assert.Contains("VALUE='Dave O&#39;Brien &amp; Co'", Admin.Post("ViewEditUsers.aspx", "UserID", "dave"))
        Assert.Contains(">Dave O&#39;Brien &amp; Co (dave)<", Admin.Get("ViewEditUsers.aspx"))
        Assert.Contains(">Dave O&#39;Brien &amp; Co&nbsp; - &nbsp;", Browser.LogOn(App.Port, "dave", "d4ve").Get("Main.aspx"))
    End Sub

    <Fact>
    Public Sub DeletedUserLosesFiltersReportsAndRights()
        ' AllDataSources "N" makes erin a user with a data-source list. The rows below use '{DS}'
        ' only as a DataSourceID value, since no data source needs to exist for them.
        App.AddUser("erin", AllDataSources:="N")
        AppFixture.Sql("INSERT INTO Filter (FilterID,UserID,DataSourceID,FilterName) VALUES ('{F-ERIN}','erin','{DS}','f');" &
            "INSERT INTO FilterDetail VALUES ('{F-ERIN}',1,'','Region','Equals','East');" &
            "INSERT INTO Report (ReportID,UserID,DataSourceID,ReportName) VALUES ('{R-ERIN}','erin','{DS}','r');" &
            "INSERT INTO ReportDetail VALUES ('{R-ERIN}',1,'Region','N','N','N');" &
            "INSERT INTO UserDataSource VALUES ('erin','{DS}')")
        Dim Admin As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Assert.Contains("has been deleted", Admin.Get("DeleteUser.aspx?UserID=erin"))
        ' The six counts are summed, so a single "0" proves that deleting the user removed the
        ' user row and every filter, report, detail and right that hung on it; one leftover row
        ' anywhere makes the sum nonzero.
        Assert.Equal("0", AppFixture.Sql("SELECT (SELECT COUNT(*) FROM Users WHERE UserID='erin') + (SELECT COUNT(*) FROM Filter WHERE UserID='erin') + " &
            "(SELECT COUNT(*) FROM FilterDetail WHERE FilterID='{F-ERIN}') + (SELECT COUNT(*) FROM Report WHERE UserID='erin') + " &
            "(SELECT COUNT(*) FROM ReportDetail WHERE ReportID='{R-ERIN}') + (SELECT COUNT(*) FROM UserDataSource WHERE UserID='erin')"))
        Assert.Contains("User ID 'nobody' does not exist.", Admin.Get("DeleteUser.aspx?UserID=nobody"))
        ' A user ID with an ampersand is passed as t%26j in the query string. The first delete
        ' names it HTML-encoded, and the second shows that it is gone.
        App.AddUser("t&j")
        AppFixture.Sql("UPDATE Users SET Name='Tom & Jerry' WHERE UserID='t&j'")
        Assert.Contains("User 'Tom &amp; Jerry' (t&amp;j) has been deleted.", Admin.Get("DeleteUser.aspx?UserID=t%26j"))
        Assert.Contains("User ID 't&amp;j' does not exist.", Admin.Get("DeleteUser.aspx?UserID=t%26j"))
    End Sub

    <Fact>
    Public Sub AddedDataSourceHoldsTheTableColumns()
        Dim Admin As Browser = Browser.LogOn(App.Port, "boss", "admin")
        ' The provider list must offer the MySQL entry, which the posts below select as
        ' DataProviderID "1".
        Assert.Contains("MySQL / MariaDB (dbProvider)", Admin.Get("AddNewDataSource.aspx"))
        Dim SourceID As String = App.AddDataSource("Added Sales")
        ' One row is stored for each column of Sales, plus a RecordCount column typed N. From the
        ' table: DECIMAL Amount and INT Quantity give N, VARCHAR Region gives A and DATE SaleDate
        ' gives D.
        Assert.Equal("Amount" & vbTab & "N" & vbLf & "Quantity" & vbTab & "N" & vbLf & "RecordCount" & vbTab & "N" & vbLf &
            "Region" & vbTab & "A" & vbLf & "SaleDate" & vbTab & "D",
            AppFixture.Sql("SELECT ColumnName,DataType FROM DataSourceColumns WHERE DataSourceID='" & SourceID & "' ORDER BY ColumnName"))

        ' The user "nobody" cannot connect. The page echoes the connection string with its &
        ' encoded, and no DataSource row is written.
        Dim Page As String = Admin.Post("AddNewDataSourceResults.aspx", "DataSourceName", "Broken", "DataProviderID", "1",
            "TableViewName", "Sales", "ConnectionString", "Server=127.0.0.1;Database=" & AppFixture.DataDatabase & ";User ID=nobody;Password=x&y")
        Assert.Contains("Unable to Connect to the Data Source", Page)
        Assert.Contains(";Password=x&amp;y", Page)
        Assert.Equal("0", AppFixture.Sql("SELECT COUNT(*) FROM DataSource WHERE DataSourceName='Broken'"))

        ' the connection string is kept as it is given, backslashes and all
        Dim Connection As String = AppFixture.DataConnection & ";Application Name=ez\reports"
        Page = Admin.Post("AddNewDataSourceResults.aspx", "DataSourceName", "R&D Sales", "DataProviderID", "1", "TableViewName", "Sales", "ConnectionString", Connection)
        Assert.Contains("The Data Source 'R&amp;D Sales' has been added.", Page)
        ' CHAR(92) is the backslash, built in SQL so that the expected string does not rest on how
        ' a backslash inside a quoted literal is read. The comparison yields "1" only when the
        ' stored string matches character for character.
        Assert.Equal("1", AppFixture.Sql("SELECT ConnectionString = CONCAT('" & AppFixture.DataConnection & ";Application Name=ez', CHAR(92), 'reports') FROM DataSource WHERE DataSourceName='R&D Sales'"))
        Assert.Contains("The Data Source R&amp;D Sales already exists.", Admin.Post("AddNewDataSourceResults.aspx", "DataSourceName", "R&D Sales", "DataProviderID", "1",
            "TableViewName", "Sales", "ConnectionString", Connection))

        ' a query in place of the name of a table or view is refused
        Page = Admin.Post("AddNewDataSourceResults.aspx", "DataSourceName", "Query", "DataProviderID", "1",
            "TableViewName", "(SELECT Region FROM Sales) AS t", "ConnectionString", AppFixture.DataConnection)
        ' Whatever is refused, no row under that name may be stored.
        Assert.Contains("is not a valid name", Page)
        Assert.Equal("0", AppFixture.Sql("SELECT COUNT(*) FROM DataSource WHERE DataSourceName='Query'"))
    End Sub

    <Fact>
    Public Sub EditedDataSourceAndColumnsAreStored()
        Dim SourceID As String = App.AddDataSource("Edited Sales")
        Dim Admin As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Dim Form As String = Admin.Post("ViewEditDataSources.aspx", "DataSourceID", SourceID)
        ' The stored heading holds "<BR>Amount", which the form must show HTML-encoded inside the
        ' single-quoted value.
        Assert.Contains("NAME=dscHeading0 VALUE='&lt;BR&gt;Amount'", Form)
        ' A "Main" submit saves only the data source's own fields. The list then shows this source
        ' with the RedFont class.
        Admin.Post("ViewEditDataSourcesResults.aspx", "SubmitType", "Main", "DataSourceID", SourceID, "DataSourceName", "Edited Sales",
            "DataProviderID", "1", "TableViewName", "Sales", "ConnectionString", AppFixture.DataConnection)
        Assert.Contains("CLASS=RedFont VALUE='" & SourceID & "'", Admin.Get("ViewEditDataSources.aspx"))

        Dim Fields As New List(Of String) From {"SubmitType", "Columns", "DataSourceID", SourceID, "DataSourceName", "Edited Sales", "NumColumns", "3"}
        Dim Names() As String = {"Amount", "Quantity", "Region", "SaleDate"}
        For i As Integer = 0 To 3
            ' Types follow the table: index 3 (SaleDate) is D, index 2 (Region) is A and the
            ' others are N. Only Amount is currency with 2 decimals. The heading's @!@ is expected
            ' back as <BR>.
            Fields.AddRange({"dscColumnName" & i, Names(i), "dscDescription" & i, "The " & Names(i), "dscDataType" & i, If(i = 3, "D", If(i = 2, "A", "N")),
                "dscIsCurrency" & i, If(i = 0, "Y", "N"), "dscDecimals" & i, If(i = 0, "2", "0"), "dscWidth" & i, "80",
                "dscHeading" & i, "My@!@" & Names(i), "dscHasLookupList" & i, "N", "dscExampleValue1" & i, "", "dscExampleValue2" & i, ""})
        Next
        Assert.Contains("has been updated", Admin.Post("ViewEditDataSourcesResults.aspx", Fields.ToArray()))
        ' ExampleValue1 is expected as "1" for Amount, even though an empty value was posted for
        ' it.
        Assert.Equal("The Amount" & vbTab & "Y" & vbTab & "2" & vbTab & "My<BR>Amount" & vbTab & "1",
            AppFixture.Sql("SELECT Description,IsCurrency,Decimals,Heading,ExampleValue1 FROM DataSourceColumns WHERE DataSourceID='" & SourceID & "' AND ColumnName='Amount'"))
        ' After the columns are saved, the source's IsOnline is still 'N'.
        Assert.Equal("N", AppFixture.Sql("SELECT IsOnline FROM DataSource WHERE DataSourceID='" & SourceID & "'"))

        ' A query given as the table name on edit is refused, and the stored TableViewName stays
        ' "Sales".
        Assert.Contains("is not a valid name", Admin.Post("ViewEditDataSourcesResults.aspx", "SubmitType", "Main", "DataSourceID", SourceID, "DataSourceName", "Edited Sales",
            "DataProviderID", "1", "TableViewName", "(SELECT Region FROM Sales) AS t", "ConnectionString", AppFixture.DataConnection))
        Assert.Equal("Sales", AppFixture.Sql("SELECT TableViewName FROM DataSource WHERE DataSourceID='" & SourceID & "'"))
    End Sub

    <Fact>
    Public Sub RefreshedColumnsKeepTheirSettingsAndGainNewOnes()
        ' A copy of Sales is made so that adding a column and renaming the table touch no other
        ' test's data.
        AppFixture.Sql("CREATE TABLE Refreshed AS SELECT * FROM Sales", AppFixture.DataDatabase)
        Dim SourceID As String = App.AddDataSource("Refreshed Sales", "Refreshed")
        ' A description set by hand must survive a refresh, while the column added next must
        ' appear with type A for its VARCHAR.
        AppFixture.Sql("UPDATE DataSourceColumns SET Description='Sales Region' WHERE DataSourceID='" & SourceID & "' AND ColumnName='Region'")
        AppFixture.Sql("ALTER TABLE Refreshed ADD COLUMN Salesman VARCHAR(30)", AppFixture.DataDatabase)
        Browser.LogOn(App.Port, "boss", "admin").Get("RefreshDataSourceColumns.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID))
        Assert.Equal("Sales Region", AppFixture.Sql("SELECT Description FROM DataSourceColumns WHERE DataSourceID='" & SourceID & "' AND ColumnName='Region'"))
        Assert.Equal("A", AppFixture.Sql("SELECT DataType FROM DataSourceColumns WHERE DataSourceID='" & SourceID & "' AND ColumnName='Salesman'"))

        ' a refresh that fails keeps the columns
        AppFixture.Sql("RENAME TABLE Refreshed TO Renamed", AppFixture.DataDatabase)
        ' With the table renamed away, the refresh reports an error, and the existing columns,
        ' description included, must still be there.
        Assert.Contains("An error has occurred", Browser.LogOn(App.Port, "boss", "admin").Get("RefreshDataSourceColumns.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID)))
        Assert.Equal("Sales Region", AppFixture.Sql("SELECT Description FROM DataSourceColumns WHERE DataSourceID='" & SourceID & "' AND ColumnName='Region'"))
    End Sub

    <Fact>
    Public Sub DeletedDataSourceLosesColumnsFiltersReportsAndRights()
        Dim SourceID As String = App.AddDataSource("Deleted Sales")
        AppFixture.Sql("INSERT INTO Filter (FilterID,UserID,DataSourceID,FilterName) VALUES ('{F-DEL}','boss','" & SourceID & "','f');" &
            "INSERT INTO FilterDetail VALUES ('{F-DEL}',1,'','Region','Equals','East');" &
            "INSERT INTO Report (ReportID,UserID,DataSourceID,ReportName) VALUES ('{R-DEL}','boss','" & SourceID & "','r');" &
            "INSERT INTO ReportDetail VALUES ('{R-DEL}',1,'Region','N','N','N');" &
            "INSERT INTO UserDataSource VALUES ('boss','" & SourceID & "')")
        Assert.Contains("has been deleted", Browser.LogOn(App.Port, "boss", "admin").Get("DeleteDataSource.aspx?DataSourceID=" & WebUtility.UrlEncode(SourceID)))
        ' As with a deleted user, the summed counts must reach 0 across the source, its columns,
        ' filters, reports, their details and user rights.
        Assert.Equal("0", AppFixture.Sql("SELECT (SELECT COUNT(*) FROM DataSource WHERE DataSourceID='" & SourceID & "') + " &
            "(SELECT COUNT(*) FROM DataSourceColumns WHERE DataSourceID='" & SourceID & "') + (SELECT COUNT(*) FROM Filter WHERE DataSourceID='" & SourceID & "') + " &
            "(SELECT COUNT(*) FROM FilterDetail WHERE FilterID='{F-DEL}') + (SELECT COUNT(*) FROM Report WHERE DataSourceID='" & SourceID & "') + " &
            "(SELECT COUNT(*) FROM ReportDetail WHERE ReportID='{R-DEL}') + (SELECT COUNT(*) FROM UserDataSource WHERE DataSourceID='" & SourceID & "')"))
        ' A missing ID containing an ampersand is reported HTML-encoded.
        Assert.Contains("Data Source ID 'a&amp;b' does not exist.", Browser.LogOn(App.Port, "boss", "admin").Get("DeleteDataSource.aspx?DataSourceID=a%26b"))
    End Sub

    <Fact>
    Public Sub WindowsLogonAdmitsKnownUsersOnly()
        ' A second copy of the program runs in its own folder on port 18090 with Windows security,
        ' beside the shared one on 18080.
        Dim Folder As String = App.Work & "-windows"
        App.Start(Folder, 18090, WindowsSecurity:=True)
        Try
            ' Both accounts have the password "secret" in htpasswd, so what turns "stranger" away
            ' is having no row in Users, not the password.
            Assert.Contains("Welcome To", New Browser(18090, New NetworkCredential("boss", "secret")).Get("Logon.aspx"))
            Assert.Contains("You Are Not Authorized To Use This Application", New Browser(18090, New NetworkCredential("stranger", "secret")).Get("Logon.aspx"))
        Finally
            ' Stopping in Finally removes the second instance and its folder even when an
            ' assertion fails.
            App.Stop(Folder, 18090)
        End Try
    End Sub
End Class
