' Starts the program once for all tests: a copy of src/ whose Web.config names a database of the
' tests' own, fresh from db/schema.sql, served by start.sh on its own port; stops it all at the end.
Imports System.IO
Imports System.Net
Imports System.Net.Http

Public Class AppFixture
    Implements IDisposable

    ''' <summary>
    ''' Start swaps this name into the Web.config of the copy, so the program under test never
    ''' touches the database named in src.
    ''' </summary>
    Public Const TestDatabase As String = "ezwebreports_test"
    ' the reports' own data: a table of sales, in a database of the tests' own
    Public Const DataDatabase As String = "ezwebreports_testdata"
    ''' <summary>
    ''' Connects with the program's own MySQL account, not root, to the database of sales data.
    ''' </summary>
    Public Const DataConnection As String = "Server=127.0.0.1;Database=" & DataDatabase & ";User ID=ezwebreports;Password=ezwebreports"
    Public Shared ReadOnly Top As String = FindTop()
    ''' <summary>
    ''' A new folder under the temp directory for each fixture, so runs never share copied files.
    ''' </summary>
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "ezwr-test-" & Guid.NewGuid().ToString("N"))
    Public Property Port As Integer = 18080

    Public Sub New()
        ' An empty database name leaves mysql with no default database, as needed when dropping or
        ' creating one.
        Sql("DROP DATABASE IF EXISTS " & TestDatabase, "")
        Start(Work, Port)
        ' an administrator of the tests' own, so that the seeded one stays as the schema makes it
        Sql("INSERT INTO Users SELECT 'boss','Boss',Password,'Y','Y','A',NULL,NOW() FROM Users WHERE UserID='admin'")
        Sql("DROP DATABASE IF EXISTS " & DataDatabase & "; CREATE DATABASE " & DataDatabase, "")
        Sql("CREATE TABLE Sales (Region VARCHAR(20), SaleDate DATE, Amount DECIMAL(10,2), Quantity INT); " &
            "INSERT INTO Sales VALUES ('East','2024-01-15',100.00,1),('East','2024-02-10',250.50,3)," &
            "('West','2024-01-20',75.25,2),('West','2024-03-05',300.00,5),('North','2024-02-28',50.00,1)", DataDatabase)
    End Sub

    ' A data source on the Sales table (or another), added as an administrator adds one, its amounts
    ' shown with two decimals; returns its ID.
    Public Function AddDataSource(ByVal Name As String, Optional ByVal Table As String = "Sales") As String
        Dim Page As String = Browser.LogOn(Port, "boss", "admin").Post("AddNewDataSourceResults.aspx",
            "DataSourceName", Name, "DataProviderID", "1", "TableViewName", Table, "ConnectionString", DataConnection)
        If Not Page.Contains("has been added") Then Throw New Exception(Page)
        ' Looks the ID up by name, so names must be unique across tests and must not contain an
        ' apostrophe. The value assigned to the function's name is read again on the next line.
        AddDataSource = Sql("SELECT DataSourceID FROM DataSource WHERE DataSourceName='" & Name & "'")
        Sql("UPDATE DataSourceColumns SET Decimals=2 WHERE ColumnName='Amount' AND DataSourceID='" & AddDataSource & "'")
    End Function

    ' A user of the given security level whose password is "admin", like boss's.
    Public Sub AddUser(ByVal UserID As String, Optional ByVal SecurityLevel As String = "U", Optional ByVal AllDataSources As String = "Y")
        ' Only the user ID has its apostrophes doubled for the SQL literal. The copied password
        ' makes every added user log on with "admin".
        UserID = UserID.Replace("'", "''")
        Sql("INSERT INTO Users SELECT '" & UserID & "','" & UserID & "',Password,'Y','" & AllDataSources & "','" & SecurityLevel & "',NULL,NOW() FROM Users WHERE UserID='boss'")
    End Sub

    Public Sub Start(ByVal Folder As String, ByVal OnPort As Integer, Optional ByVal WindowsSecurity As Boolean = False)
        Dim Web As String = Path.Combine(Folder, "web")
        Directory.CreateDirectory(Folder)
        Run("cp", "-r " & Q(Path.Combine(Top, "src")) & " " & Q(Web), Top)
        ' Files in TEMP whose names start with "{" are removed from the copy.
        For Each Left As String In Directory.GetFiles(Path.Combine(Web, "TEMP"), "{*")
            File.Delete(Left)
        Next
        Dim Config As String = Path.Combine(Web, "Web.config")
        ' This works only if Web.config holds exactly "Database=ezwebreports;". Otherwise the copy
        ' keeps that database name.
        Dim Text As String = File.ReadAllText(Config).Replace("Database=ezwebreports;", "Database=" & TestDatabase & ";")
        If WindowsSecurity Then
            Text = Text.Replace("""UseWindowsSecurity"" value=""N""", """UseWindowsSecurity"" value=""Y""")
            ' One apr1 hash of "secret" is made and written for both users, so they share a
            ' password.
            Dim Hash As String = Run("openssl", "passwd -apr1 secret", Top).Trim()
            File.WriteAllText(Path.Combine(Folder, "htpasswd"), "boss:" & Hash & vbLf & "stranger:" & Hash & vbLf)
        End If
        File.WriteAllText(Config, Text)
        Run("bash", Q(Path.Combine(Top, "start.sh")), Top, Env(Folder, OnPort, WindowsSecurity))
    End Sub

    Public Sub [Stop](ByVal Folder As String, ByVal OnPort As Integer)
        ' Stopping passes WindowsSecurity False because HTPASSWD is added only when
        ' WindowsSecurity is set; PORT, DB, WEBROOT and RUNDIR still match the start.
        Run("bash", Q(Path.Combine(Top, "start.sh")) & " stop", Top, Env(Folder, OnPort, False))
        Directory.Delete(Folder, True)
    End Sub

    Private Function Env(ByVal Folder As String, ByVal OnPort As Integer, ByVal WindowsSecurity As Boolean) As Dictionary(Of String, String)
        ' start.sh reads these variables. PORT and RUNDIR keep two instances apart, and NOBUILD is
        ' set to "1".
        Dim Variables As New Dictionary(Of String, String) From {{"PORT", OnPort}, {"DB", TestDatabase}, {"NOBUILD", "1"},
            {"WEBROOT", Path.Combine(Folder, "web")}, {"RUNDIR", Path.Combine(Folder, "run")}}
        If WindowsSecurity Then Variables("HTPASSWD") = Path.Combine(Folder, "htpasswd")
        Return Variables
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the shared instance and drops both databases once every test in the collection has
        ' run.
        [Stop](Work, Port)
        Sql("DROP DATABASE IF EXISTS " & TestDatabase & "; DROP DATABASE IF EXISTS " & DataDatabase, "")
    End Sub

    ' Runs SQL through the mysql client as the machine's root; returns the rows, tab-separated.
    Public Shared Function Sql(ByVal Statement As String, Optional ByVal Database As String = TestDatabase) As String
        ' -N drops the header line and -B gives tab-separated rows. TrimEnd removes the final
        ' newline, so a single value compares directly, for example "0".
        Return Run("mysql", "-uroot -N -B " & Database & " -e " & Q(Statement), Top).TrimEnd()
    End Function

    Public Shared Function Run(ByVal Program As String, ByVal Arguments As String, ByVal Folder As String,
                               Optional ByVal Variables As Dictionary(Of String, String) = Nothing) As String
        Dim Info As New ProcessStartInfo(Program, Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        If Variables IsNot Nothing Then
            For Each Pair In Variables
                Info.EnvironmentVariables(Pair.Key) = Pair.Value
            Next
        End If
        Using Proc As Process = Process.Start(Info)
            ' Stderr is read asynchronously while stdout is read to its end, so neither pipe can
            ' fill and stall the child. A nonzero exit throws with both outputs.
            Dim Errors = Proc.StandardError.ReadToEndAsync()
            Dim Output As String = Proc.StandardOutput.ReadToEnd()
            Proc.WaitForExit()
            If Proc.ExitCode <> 0 Then Throw New Exception(Program & " " & Arguments & " failed: " & Errors.Result & Output)
            Return Output
        End Using
    End Function

    Private Shared Function Q(ByVal Value As String) As String
        ' Each single quote inside becomes '\'' (close, escaped quote, reopen), the form a POSIX
        ' shell reads back as the original text.
        Return "'" & Value.Replace("'", "'\''") & "'"
    End Function

    Private Shared Function FindTop() As String
        Dim Folder As String = Path.GetDirectoryName(GetType(AppFixture).Assembly.Location)
        ' Walks up from the test assembly's folder until it finds the folder that holds start.sh.
        While Not File.Exists(Path.Combine(Folder, "start.sh"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        End While
        Return Folder
    End Function
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class

' A browser's session with the program: cookies, and by default a User-Agent that the Logon page admits.
Public Class Browser
    Private ReadOnly Client As HttpClient
    Private ReadOnly Address As String

    Public Sub New(ByVal Port As Integer, Optional ByVal Credentials As ICredentials = Nothing,
                   Optional ByVal UserAgent As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
        Address = "http://127.0.0.1:" & Port & "/"
        ' The cookie container keeps the session cookie from the logon for every later request of
        ' the same Browser.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .Credentials = Credentials})
        Client.Timeout = TimeSpan.FromMinutes(3)
        Client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", UserAgent)
    End Sub

    Public Function [Get](ByVal Page As String) As String
        ' Blocks on the result. GetStringAsync throws on a non-success status, whereas Fetch
        ' returns the response so that the status can be checked.
        Return Client.GetStringAsync(Address & Page).Result
    End Function

    Public Function Fetch(ByVal Page As String) As HttpResponseMessage
        Return Client.GetAsync(Address & Page).Result
    End Function

    ' Posts Fields, given as name, value, name, value...
    Public Function Post(ByVal Page As String, ParamArray Fields() As String) As String
        Dim Pairs As New List(Of KeyValuePair(Of String, String))
        ' Fields must come in pairs; an odd count throws on the missing value. The body is
        ' returned whatever the status.
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Pairs.Add(New KeyValuePair(Of String, String)(Fields(i), Fields(i + 1)))
        Next
        Return Client.PostAsync(Address & Page, New FormUrlEncodedContent(Pairs)).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function LogOn(ByVal Port As Integer, ByVal UserID As String, ByVal Password As String) As Browser
        LogOn = New Browser(Port)
        Dim Page As String = LogOn.Post("Logon.aspx", "UserID", UserID, "Password", Password)
        ' A logon counts as done only when the page says "Welcome To", and otherwise the page is
        ' thrown so that the failure shows why.
        If Not Page.Contains("Welcome To") Then Throw New Exception("Log on as " & UserID & " failed: " & Page)
    End Function
End Class
