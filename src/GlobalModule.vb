Option Explicit On

Imports System
Imports System.Web
Imports System.Reflection
Imports System.Security
Imports System.Text
Imports System.Data
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpUtility


''' <summary>
''' Members of a VB module are Shared and callable without qualification, so any page in the project
''' reaches these settings and helpers directly.
''' </summary>
Module GlobalModule

#Region "Global Constants"

   ''' <summary>
   ''' Carriage return plus line feed, the same two characters as vbCrLf, which the menu code below
   ''' uses instead.
   ''' </summary>
   Public Const CrLf As String = Chr(13) & Chr(10)

#End Region

#Region "Global Variables"

   ''' <summary>
   ''' Module fields are Shared: one copy per application domain, so a value written while handling
   ''' one request is seen by every other request and session.
   ''' </summary>
   Public ApplicationDSN As String
   Public ApplicationID As String
   Public ApplicationLicenseCode As String
   Public ApplicationWatermark As String
   ''' <summary>
   ''' Read by MakeSQLFromReport and MakeSQLFromFilter and passed to GetDataObjects, which
   ''' lower-cases it before matching, so its letter case does not matter.
   ''' </summary>
   Public ApplicationDataProviderName As String
   ''' <summary>
   ''' Assigned unchanged to the connection that MakeSQLFromReport and MakeSQLFromFilter each open.
   ''' </summary>
   Public ApplicationConnectionString As String
   Public ApplicationUsesWindowsSecurity As String
   Public ApplicationAllowAllDataFilter As String
   Public ApplicationPasswordExpireDays As Integer

   Public FormattingCurrencySymbol As String
   Public FormattingCurrencyPosition As String
   Public FormattingDateFormat As String
#End Region

#Region "Methods"

   ''' <summary>
   ''' Creates an unopened connection and command for the named provider, and sets ParameterString
   ''' to that provider's parameter marker style. Callers then set the connection string, open the
   ''' connection and attach it to the command themselves.
   ''' </summary>
   Public Sub GetDataObjects( _
         ByVal DataProviderName As String, _
         ByRef ConnectionObject As IDbConnection, _
         ByRef CommandObject As IDbCommand, _
         Optional ByRef ParameterString As String = "?")

      Dim Wrapper As Assembly

      ' There is no Case Else, so an unrecognised name leaves all three ByRef arguments as the
      ' caller passed them; uninitialised variables stay Nothing and fail on first use.
      Select Case LCase(DataProviderName)
         Case "system.data.sqlclient"
            ConnectionObject = New System.Data.SqlClient.SqlConnection
            CommandObject = New System.Data.SqlClient.SqlCommand
            ' Named markers end in "1", which AddSQLParameter replaces with the next parameter
            ' number; "?" marks positional parameters and is used unchanged.
            ParameterString = "@p1"
         Case "system.data.oledb"
            ConnectionObject = New System.Data.OleDb.OleDbConnection
            CommandObject = New System.Data.OleDb.OleDbCommand
            ParameterString = "?"
         Case "microsoft.data.odbc"
            ' Providers outside System.Data are loaded by assembly name at run time. Their classes
            ' are created by full type name, with ignoreCase True, and cast to the IDb interfaces.
            ' Assembly.Load throws if the assembly cannot be found.
            Wrapper = Assembly.Load("Microsoft.Data.Odbc")
            ConnectionObject = CType(Wrapper.CreateInstance("Microsoft.Data.Odbc.OdbcConnection", True), IDbConnection)
            CommandObject = CType(Wrapper.CreateInstance("Microsoft.Data.Odbc.OdbcCommand", True), IDbCommand)
            Wrapper = Nothing
            ParameterString = "?"
         Case "dbprovider"
            Wrapper = Assembly.Load("dbProvider")
            ConnectionObject = CType(Wrapper.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlConnection", True), IDbConnection)
            CommandObject = CType(Wrapper.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlCommand", True), IDbCommand)
            Wrapper = Nothing
            ParameterString = "@p1"
         Case "corelab.mysql"
            Wrapper = Assembly.Load("CoreLab.MySql")
            ConnectionObject = CType(Wrapper.CreateInstance("CoreLab.MySql.MySqlConnection", True), IDbConnection)
            CommandObject = CType(Wrapper.CreateInstance("CoreLab.MySql.MySqlCommand", True), IDbCommand)
            Wrapper = Nothing
            ParameterString = "?"
         Case "oracle.dataaccess"
            Wrapper = Assembly.Load("Oracle.DataAccess")
            ConnectionObject = CType(Wrapper.CreateInstance("Oracle.DataAccess.Client.OracleConnection", True), IDbConnection)
            CommandObject = CType(Wrapper.CreateInstance("Oracle.DataAccess.Client.OracleCommand", True), IDbCommand)
            Wrapper = Nothing
            ParameterString = ":p1"

         Case "ibm.data.db2"
            Wrapper = Assembly.Load("IBM.Data.DB2")
            ConnectionObject = CType(Wrapper.CreateInstance("IBM.Data.DB2.DB2Connection", True), IDbConnection)
            CommandObject = CType(Wrapper.CreateInstance("IBM.Data.DB2.DB2Command", True), IDbCommand)
            Wrapper = Nothing
            ParameterString = "?"
      End Select

   End Sub

   ''' <summary>
   ''' Writes the page's top menu as HTML straight to Response. It shows a logged-out row, or the
   ''' user's menu with an Admin Menu cell for security level "A". After that it always writes a
   ''' hidden drop-down table of admin entries. The onClick handlers named here must exist in the
   ''' page's client script.
   ''' </summary>
   Public Sub WriteMainMenu(ByRef Request As HttpRequest, _
            ByRef Response As HttpResponse, _
            ByRef Session As System.Web.SessionState.HttpSessionState)

      Response.Write("<DIV ID=MainMenuDIV STYLE='position:relative;visibility:visible'>")
      Response.Write("<TABLE CLASS=MainMenu CELLSPACING=0 CELLPADDING=0 BORDER=0 WIDTH=100%>" & vbCrLf)
      ' A missing session value is Nothing, which compares equal to False, so a new session gets
      ' the logged-out row.
      If Session("User.LoggedIn") = False Then
         Response.Write("<TR STYLE='height:45'><TD STYLE='height:45' BACKGROUND='TopMenuBG.jpg'>&nbsp;</TD></TR>" & vbCrLf)
         Response.Write("<TR>" & vbCrLf)
         Response.Write("<TD CLASS=NoMenu>" & Session("CopyrightMessage") & "</TD>" & vbCrLf)
         Response.Write("</TR>" & vbCrLf)
      Else
         ' The colspan matches the cell count of the row below: 8 cells (four menus, three
         ' separators, the name cell), plus a separator and the Admin Menu cell for "A", giving
         ' 10.
         If Session("User.SecurityLevel") = "A" Then
            Response.Write("<TR STYLE='height:45'><TD STYLE='height:45' COLSPAN=10 BACKGROUND='TopMenuBG.jpg'>&nbsp;</TD></TR>" & vbCrLf)
         Else
            Response.Write("<TR STYLE='height:45'><TD STYLE='height:45' COLSPAN=8 BACKGROUND='TopMenuBG.jpg'>&nbsp;</TD></TR>" & vbCrLf)
         End If
         Response.Write("<TR>" & vbCrLf)
         Response.Write("<TD ID=GenerateReportsMenu CLASS=Menu STYLE='width:105' " & _
         "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(1)><B>Generate Reports</B></TD>" & vbCrLf)
         Response.Write("<TD CLASS=Menu STYLE='width:5;text-align:center'>|</TD>" & vbCrLf)
         Response.Write("<TD ID=DesignReportsMenu CLASS=Menu STYLE='width:90' " & _
         "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(2)><B>Design Reports</B></TD>" & vbCrLf)
         Response.Write("<TD CLASS=Menu STYLE='width:5;text-align:center'>|</TD>" & vbCrLf)
         Response.Write("<TD ID=EditFiltersMenu CLASS=Menu STYLE='width:60' " & _
         "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(3)><B>Edit Filters</B></TD>" & vbCrLf)
         Response.Write("<TD CLASS=Menu STYLE='width:5;text-align:center'>|</TD>" & vbCrLf)
         Response.Write("<TD ID=LogoffMenu CLASS=Menu STYLE='width:40' " & _
         "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(9)><B>Logoff</B></TD>" & vbCrLf)
         ' The user name is HTML-encoded; the date is formatted in the server's current culture.
         Response.Write("<TD CLASS=ApplicationName STYLE='text-align:right'><B>" & HtmlEncode(Session("User.Name")) & "&nbsp; - &nbsp;" & Format(Now(), "dddd,  MMMM d, yyyy") & "</B></TD>" & vbCrLf)
         If Session("User.SecurityLevel") = "A" Then
            Response.Write("<TD CLASS=Menu STYLE='width:5;text-align:right'>|</TD>" & vbCrLf)
            Response.Write("<TD ID=AdminMenu CLASS=Menu STYLE='width:150' " & _
            "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=showMenu(this)><FONT COLOR=Green><B>Admin Menu</B></FONT></TD>" & vbCrLf)
         End If
         Response.Write("</TR>" & vbCrLf)
      End If
      Response.Write("</TABLE></DIV>" & vbCrLf)

      ' Written for every user, hidden and placed off-screen at -999; only the Admin Menu cell's
      ' onClick calls showMenu.
      Response.Write("<DIV ID=DropDownMenu STYLE='visibility:hidden; position:absolute; top:-999; left:-999; z-index:9999'>" & vbCrLf)
      Response.Write("<TABLE CLASS=Menu CELLSPACING=0 CELLPADDING=0>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=Menu STYLE='cursor:default'> &nbsp;<B>Users</B></TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      ' selectMenu numbers 4 to 7 are used here and 1, 2, 3 and 9 in the main row, so each number
      ' names one action.
      Response.Write("<TD CLASS=Menu " & _
      "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(4)> &nbsp; &nbsp; - View/Edit Users</TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=Menu " & _
      "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(5)> &nbsp; &nbsp; - Add New User</TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=MenuDivider>&nbsp;</TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=Menu STYLE='cursor:default'> &nbsp;<B>Data Sources</B></TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=Menu " & _
      "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(6)> &nbsp; &nbsp; - View/Edit Data Sources</TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=Menu " & _
      "onMouseOver=menuMouseOver(this) onMouseOut=menuMouseOut(this) onClick=selectMenu(7)> &nbsp; &nbsp; - Add New Data Source</TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("<TR>" & vbCrLf)
      Response.Write("<TD CLASS=MenuDivider>&nbsp;</TD>" & vbCrLf)
      Response.Write("</TR>" & vbCrLf)

      Response.Write("</TABLE>" & vbCrLf)
      Response.Write("</DIV>" & vbCrLf)

   End Sub

   ''' <summary>
   ''' The string is parsed as a date in the current culture, and an unparseable value throws. The
   ''' result is always four-digit year, month, day, joined by hyphens.
   ''' </summary>
   Public Function MakeSQLDate(ByVal sDate As String) As String
      Return Format(CType(sDate, DateTime), _
      "yyyy-MM-dd")
   End Function

   ''' <summary>
   ''' Doubles each single quote so the text can sit inside a quoted SQL literal: it's becomes
   ''' it''s.
   ''' </summary>
   Private Function MakeSQLText(ByVal Value As String) As String
      Return Replace(Value, "'", "''")
   End Function

   ' A number as it stands; any other text as a quoted literal, so that it cannot change the SQL
   Private Function MakeSQLNumber(ByVal Value As String) As String
      ' IsNumeric follows VB's culture-aware rules, so "12.5" comes back unchanged, while "abc"
      ' becomes 'abc'.
      If IsNumeric(Value) Then Return Value
      Return "'" & MakeSQLText(Value) & "'"
   End Function

   ' A value for a quoted JavaScript string literal in a page
   Public Function MakeJSText(ByVal Value As Object) As String
      ' Convert.ToString turns Nothing into an empty string before encoding.
      Return JavaScriptStringEncode(Convert.ToString(Value))
   End Function

   ' Adds a parameter holding Value to the command and returns its marker for the command's SQL:
   ' "?" where the provider's markers are positional, else ParameterString numbered after the
   ' parameters already added ("@p1", "@p2"...).
   Public Function AddSQLParameter(ByRef MyCommand As IDbCommand, ByVal ParameterString As String, ByVal Value As Object) As String
      Dim SQLParm As IDataParameter = MyCommand.CreateParameter()
      ' With ParameterString "@p1" and one parameter already on the command, the trailing "1" is
      ' cut and 2 appended, giving "@p2". With none, it stays "@p1".
      If ParameterString <> "?" Then ParameterString = Left(ParameterString, Len(ParameterString) - 1) & (MyCommand.Parameters.Count + 1)
      SQLParm.ParameterName = ParameterString
      SQLParm.Direction = ParameterDirection.Input
      SQLParm.Value = Value
      MyCommand.Parameters.Add(SQLParm)
      Return ParameterString
   End Function

   ' A table or view name, plain or quoted, with its owner or schema: "Sales", "dbo.[Sales 2003]"
   Public Function IsTableViewName(ByVal Name As String) As Boolean
      ' Each part is either a word character followed by word characters or $, # or @, or any text
      ' inside brackets, backticks or double quotes that does not contain its own closing
      ' character.
      Dim Part As String = "(\w[\w$#@]*|\[[^\]]+\]|`[^`]+`|""[^""]+"")"
      ' Parts must be joined by single dots with nothing else around them, so "a.b.c" matches and
      ' "a b" or "a..b" does not; an empty name is rejected before the regex runs.
      Return Name <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(Name, "^" & Part & "(\." & Part & ")*$")
   End Function

#End Region

#Region "Generic Functions"

   ''' <summary>
   ''' A new GUID in upper case, wrapped in braces: 38 characters in all.
   ''' </summary>
   Public Function GenerateGUID()
      Return "{" & UCase(System.Guid.NewGuid.ToString) & "}"
   End Function

   ''' <summary>
   ''' Triple-DES encrypts the UTF-8 bytes of Data and returns the raw ciphertext bytes. The key is
   ''' the MD5 hash of Key's UTF-8 bytes, and the IV is fixed. DecryptData reverses this only when
   ''' given the same Key.
   ''' </summary>
   Public Function EncryptData(ByVal Data As String, ByVal Key As String) As Byte()

      Dim desProvider As New TripleDESCryptoServiceProvider
      Dim bOutput As Byte()
      Dim byKey As Byte()
      Dim bDataToEncrypt As Byte()
      ' Must stay byte-for-byte identical to the IV in DecryptData, or decryption of stored values
      ' fails.
      Dim IV() As Byte = {12, 34, 140, 17, 201, 37, 88, 91}

      bDataToEncrypt = System.Text.Encoding.UTF8.GetBytes(Data)
      ' MD5 yields 16 bytes, which is why KeySize is set to 128 bits rather than the 192-bit
      ' three-key size.
      byKey = MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))
      desProvider.KeySize = 128
      Dim desEncrypt As ICryptoTransform = desProvider.CreateEncryptor(byKey, IV)
      Dim encryptStream As New MemoryStream
      Dim csStream As New CryptoStream(encryptStream, desEncrypt, CryptoStreamMode.Write)

      csStream.Write(bDataToEncrypt, 0, bDataToEncrypt.Length)
      ' FlushFinalBlock adds padding to a whole 8-byte block, so 5 bytes of data encrypt to 8, and
      ' 8 bytes encrypt to 16.
      csStream.FlushFinalBlock()

      encryptStream.Position = 0
      ' The stream is rewound and copied into an array of exactly its length.
      ReDim bOutput(CInt(encryptStream.Length - 1L))
      encryptStream.Read(bOutput, 0, CInt(encryptStream.Length))
      encryptStream.Close()

      csStream.Close()
      csStream = Nothing
      encryptStream = Nothing
      desProvider = Nothing

      Return bOutput

   End Function

   ''' <summary>
   ''' Reverses EncryptData, but takes the ciphertext as a string and returns the plaintext read as
   ''' ASCII. Any failure is reported as the text "Invalid Key!" instead of an exception.
   ''' </summary>
   Public Function DecryptData(ByVal EncryptedString As String, ByVal Key As String) As String

      Dim desProvider As New TripleDESCryptoServiceProvider
      Dim byKey As Byte()
      Dim bDataToDecrypt As Byte()
      Dim bOutput As Byte()
      Dim DataLength As Integer
      Dim IV() As Byte = {12, 34, 140, 17, 201, 37, 88, 91}
      Dim encryptStream As MemoryStream
      Dim csStream As CryptoStream

      Try
         ' Each character becomes one byte through Asc, so the string must carry exactly one
         ' character per ciphertext byte. A character whose code exceeds 255 makes the Byte
         ' conversion throw, which leads to the Catch.
         ReDim bDataToDecrypt(Len(EncryptedString) - 1)
         For DataLength = 1 To bDataToDecrypt.Length
            bDataToDecrypt(DataLength - 1) = CType(Asc(Mid(EncryptedString, DataLength, 1)), Byte)
         Next DataLength
         byKey = MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))
         Dim desDecrypt As ICryptoTransform = desProvider.CreateDecryptor(byKey, IV)
         encryptStream = New MemoryStream
         csStream = New CryptoStream(encryptStream, desDecrypt, CryptoStreamMode.Write)

         With csStream
            .Write(bDataToDecrypt, 0, bDataToDecrypt.Length)
            .FlushFinalBlock()
         End With

         encryptStream.Position = 0
         ReDim bOutput(CInt(encryptStream.Length - 1L))
         encryptStream.Read(bOutput, 0, CInt(encryptStream.Length))
         encryptStream.Close()
         csStream.Close()

      Catch Exc As Exception
         ' A wrong key usually surfaces here as a padding error from FlushFinalBlock, so callers
         ' cannot tell it apart from malformed input.
         DecryptData = "Invalid Key!"
         csStream = Nothing
         encryptStream = Nothing
         desProvider = Nothing
         Exit Function
      End Try

      csStream = Nothing
      encryptStream = Nothing
      desProvider = Nothing

      ' Reached only when the Try block completed, so bOutput is filled.
      DecryptData = System.Text.Encoding.ASCII.GetString(bOutput)

   End Function

   ''' <summary>
   ''' Builds 40 characters from cryptographically random bytes. Each character lies between code 48
   ''' ("0") and code 125 ("}").
   ''' </summary>
   Public Function GenerateRandomString() As String

      Dim Increment As Integer
      Dim RandomByte(0) As Byte
      Dim RandomString As String
      Dim Generator As New RNGCryptoServiceProvider

      RandomString = ""

      For Increment = 1 To 40
         Do
            Generator.GetBytes(RandomByte)
         Loop While RandomByte(0) >= 234
         ' A byte of 100 gives 100 Mod 78 = 22, and 22 + 48 = 70, which is "F".
         RandomString = RandomString & Chr(RandomByte(0) Mod 78 + 48)
      Next Increment

      Return RandomString

   End Function

   ''' <summary>
   ''' Rebuilds a report's stored SELECT, GROUP BY and ORDER BY clauses from its ReportDetail rows
   ''' and writes them back to the Report row. It returns the three joined by spaces. The SELECT
   ''' text holds only the column list, without the SELECT keyword.
   ''' </summary>
   Public Function MakeSQLFromReport(ByVal ReportID) As Object

      Dim SQL As New StringBuilder("")
      Dim SelectClause As New StringBuilder("")
      Dim GroupByClause As New StringBuilder("")
      Dim OrderByClause As New StringBuilder("")

      Dim FieldName As String
      Dim SortOrder As Char
      Dim GroupFlag As Char
      Dim TotalFlag As Char

      Dim DataSourceID As String
      Dim DetailSummaryFlag As Char

      Dim RDAConn As IDbConnection
      Dim RDACmd As IDbCommand
      Dim RDAReader As IDataReader
      Dim ParameterString As String

      ' Opens its own connection from the shared provider name and connection string, and closes
      ' it before returning.
      GetDataObjects(ApplicationDataProviderName, RDAConn, RDACmd, ParameterString)

      RDAConn.ConnectionString = ApplicationConnectionString
      RDAConn.Open()
      RDACmd.Connection = RDAConn

      SQL.Remove(0, SQL.Length)
      SQL.Append("SELECT * FROM Report WHERE ReportID='" & MakeSQLText(ReportID) & "'")
      RDACmd.CommandText = SQL.ToString()
      RDAReader = RDACmd.ExecuteReader()
      ' Read's result is not checked, so the ReportID must exist; otherwise reading DataSourceID
      ' throws.
      RDAReader.Read()
      DataSourceID = CType(RDAReader("DataSourceID"), String)
      DetailSummaryFlag = CType(RDAReader("DetailSummaryFlag"), Char)
      RDAReader.Close()

      SQL.Remove(0, SQL.Length)
      ' Only detail columns that belong to the report's data source are kept, in ColumnNumber
      ' order, which sets the order of columns in all three clauses.
      SQL.Append("SELECT rd.* FROM ReportDetail rd INNER JOIN DataSourceColumns dsc ON dsc.ColumnName = rd.ColumnName ")
      SQL.Append("WHERE dsc.DataSourceID = '" & MakeSQLText(DataSourceID) & "' AND rd.ReportID='" & MakeSQLText(ReportID) & "' ORDER BY rd.ColumnNumber")
      RDACmd.CommandText = SQL.ToString()
      RDAReader = RDACmd.ExecuteReader()

      ' "S" marks a summary report. Only then is GROUP BY used and columns flagged Total are
      ' summed.
      If CType(DetailSummaryFlag, String) = "S" Then
         GroupByClause.Append("GROUP BY ")
      End If
      OrderByClause.Append("ORDER BY ")

      While RDAReader.Read()
         FieldName = CType(RDAReader("ColumnName"), String)
         GroupFlag = CType(RDAReader("GroupBy"), Char)
         SortOrder = CType(RDAReader("OrderBy"), Char)
         TotalFlag = CType(RDAReader("Total"), Char)
         ' The column name RecordCount is replaced by COUNT(*) aliased back to RecordCount.
         If FieldName = "RecordCount" Then
            SelectClause.Append("COUNT(*) AS RecordCount,")
         ElseIf CType(TotalFlag, String) = "Y" And CType(DetailSummaryFlag, String) = "S" Then
            SelectClause.Append("SUM(" & FieldName & ") AS " & FieldName & ",")
         Else
            SelectClause.Append(FieldName & ",")
         End If
         If CType(GroupFlag, String) = "Y" And CType(DetailSummaryFlag, String) = "S" Then
            GroupByClause.Append(FieldName & ",")
         End If
         ' Any value other than "N" adds the column to ORDER BY. "A" and "D" add a direction;
         ' other values use the database's default order.
         If CType(SortOrder, String) <> "N" Then
            OrderByClause.Append(FieldName)
            If CType(SortOrder, String) = "A" Then
               OrderByClause.Append(" ASC")
            End If
            If CType(SortOrder, String) = "D" Then
               OrderByClause.Append(" DESC")
            End If
            OrderByClause.Append(",")
         End If
      End While
      RDAReader.Close()

      ' Drops the trailing comma. The report must have at least one matching detail row, or this
      ' Remove on an empty builder throws.
      SelectClause.Remove(SelectClause.Length - 1, 1)
      If CType(DetailSummaryFlag, String) = "S" Then
         If CType(GroupByClause.Chars(GroupByClause.Length - 1), String) = "," Then
            GroupByClause.Remove(GroupByClause.Length - 1, 1)
         End If

         ' With no grouped columns the bare "GROUP BY " is replaced by one space, so the stored
         ' clause is never a dangling keyword. Detail reports keep an empty GROUP BY. Example: a
         ' summary with Region (group Y, sort A) and Amount (total Y, sort N) yields
         ' "Region,SUM(Amount) AS Amount", "GROUP BY Region" and "ORDER BY Region ASC".
         If GroupByClause.ToString = "GROUP BY " Then
            GroupByClause.Remove(0, GroupByClause.Length)
            GroupByClause.Append(" ")
         End If
      End If

      If CType(OrderByClause.Chars(OrderByClause.Length - 1), String) = "," Then
         OrderByClause.Remove(OrderByClause.Length - 1, 1)
      End If
      If OrderByClause.ToString = "ORDER BY " Then
         OrderByClause.Remove(0, OrderByClause.Length)
         OrderByClause.Append(" ")
      End If

      SQL.Remove(0, SQL.Length)
      SQL.Append("UPDATE Report ")
      SQL.Append("SET SELECTClause = '" & MakeSQLText(SelectClause.ToString) & "', ")
      SQL.Append("GROUPBYClause = '" & MakeSQLText(GroupByClause.ToString) & "', ")
      SQL.Append("ORDERBYClause = '" & MakeSQLText(OrderByClause.ToString) & "' ")
      SQL.Append("WHERE ReportID = '" & MakeSQLText(ReportID) & "'")
      RDACmd.CommandText = SQL.ToString
      ' Runs the UPDATE through the same command object used for the reads above.
      RDAReader = RDACmd.ExecuteReader()

      RDAConn.Close()
      RDAReader = Nothing
      RDACmd.Dispose()
      RDAConn.Dispose()

      Return SelectClause.ToString & " " & GroupByClause.ToString & " " & OrderByClause.ToString

   End Function

   ''' <summary>
   ''' Turns a filter's FilterDetail rows into a WHERE clause and two descriptions, one HTML and one
   ''' plain text, and stores all three on the Filter row. It also stamps the row's LastSavedDate
   ''' with the current time. Each row's operator supplies an SQL template in which [1], [2] or
   ''' [List] stand for the row's comma-separated Parameters.
   ''' </summary>
   Public Function MakeSQLFromFilter(ByVal DataSourceID As String, ByVal FilterID As String, ByVal FilterType As String) As Object

      Dim Conjunction As String
      Dim ColumnName As String
      Dim Description As String
      Dim [Operator] As String
      Dim DataType As String

      Dim SQL As New StringBuilder("")
      Dim WHEREClauseString As New StringBuilder("")
      Dim FilterDescriptionString As New StringBuilder("")
      Dim FilterDescriptionTextOnlyString As New StringBuilder("")

      Dim RDAConn As IDbConnection
      Dim RDACmd As IDbCommand
      Dim RDAReader As IDataReader
      Dim ParameterString As String
      Dim Loop1 As Integer
      Dim Params As String
      Dim SQLParams As String
      Dim SQLWord As String
      Dim [ParamArray]() As String

      GetDataObjects(ApplicationDataProviderName, RDAConn, RDACmd, ParameterString)

      RDAConn.ConnectionString = ApplicationConnectionString
      RDAConn.Open()
      RDACmd.Connection = RDAConn

      SQL.Remove(0, SQL.Length)
      ' Each detail row is joined to its operator's SQL template and its column's data type and
      ' description. Rows are read in FilterNumber order, the order the conditions appear in the
      ' clause.
      SQL.Append("SELECT fd.*,op.SQL,dsc.DataType,dsc.Description FROM FilterDetail fd INNER JOIN FilterOperators op ON fd.Operator = op.Operator ")
      SQL.Append("INNER JOIN DataSourceColumns dsc ON dsc.ColumnName = fd.ColumnName ")
      SQL.Append("WHERE dsc.DataSourceID = '" & MakeSQLText(DataSourceID) & "' AND fd.FilterID='" & MakeSQLText(FilterID) & "' ")
      SQL.Append("ORDER BY fd.FilterNumber")

      RDACmd.CommandText = SQL.ToString
      RDAReader = RDACmd.ExecuteReader()

      Dim PreviousConjunction As String = ""
      Dim PreviousColumnName As String = ""
      Dim PreviousSQL As String = ""

      While RDAReader.Read()
         Conjunction = Trim(CType(RDAReader("Conjunction"), String))
         ColumnName = CType(RDAReader("ColumnName"), String)
         Description = CType(RDAReader("Description"), String)
         [Operator] = CType(RDAReader("Operator"), String)
         Params = CType(RDAReader("Parameters"), String)
         ' Parameters are split on every comma, so a single value containing a comma becomes two
         ' values.
         [ParamArray] = Split(Params, ",")
         DataType = CType(RDAReader("DataType"), String)
         SQLWord = CType(RDAReader("SQL"), String)

         ' Operators whose name contains "Between" show two values and need at least two
         ' parameters, or index 1 is out of range.
         If InStr([Operator], "Between") > 0 Then
            FilterDescriptionString.Append(Conjunction & " <FONT COLOR=#000060><B>" & Description & "</B></FONT> <FONT COLOR=Teal><B>" & [Operator] & "</B></FONT> " & HtmlEncode([ParamArray](0)) & " and " & HtmlEncode([ParamArray](1)) & " ")
            FilterDescriptionTextOnlyString.Append(Conjunction & " " & Description & " " & [Operator] & " " & [ParamArray](0) & " and " & [ParamArray](1) & " ")
         Else
            FilterDescriptionString.Append(Conjunction & " <FONT COLOR=#000060><B>" & Description & "</B></FONT> <FONT COLOR=Teal><B>" & [Operator] & "</B></FONT> " & HtmlEncode(Params) & " ")
            FilterDescriptionTextOnlyString.Append(Conjunction & " " & Description & " " & [Operator] & " " & Params & " ")

         End If

         ' For date columns every value is replaced by "@@@" after the descriptions are built, so
         ' descriptions show real dates but the SQL carries only the "@@@" text.
         If DataType = "D" Then
            For Loop1 = 0 To UBound([ParamArray])
               [ParamArray](Loop1) = "@@@"
            Next Loop1
            Params = Join([ParamArray], ",")
         End If

         ' [List] takes all values: "x,y" on a text column ("A") becomes 'x','y', each
         ' quote-escaped; other non-date columns pass each value through MakeSQLNumber.
         If InStr(SQLWord, "[List]") > 0 Then
            If DataType = "A" Or DataType = "D" Then
               If DataType = "D" Then
                  SQLParams = Params
               Else
                  SQLParams = "'" & Replace(MakeSQLText(Params), ",", "','") & "'"
               End If
            Else
               SQLParams = Join(Array.ConvertAll([ParamArray], AddressOf MakeSQLNumber), ",")
            End If
            SQLParams = Replace(SQLWord, "[List]", SQLParams)
         ElseIf InStr(SQLWord, "[2]") > 0 Then
            If DataType = "A" Or DataType = "D" Then
               If DataType = "D" Then
                  SQLParams = Replace(SQLWord, "[1]", [ParamArray](0))
               Else
                  SQLParams = Replace(SQLWord, "[1]", "'" & MakeSQLText([ParamArray](0)) & "'")
               End If
            Else
               SQLParams = Replace(SQLWord, "[1]", MakeSQLNumber([ParamArray](0)))
            End If
            If DataType = "A" Or DataType = "D" Then
               If DataType = "D" Then
                  SQLParams = Replace(SQLParams, "[2]", [ParamArray](1))
               Else
                  SQLParams = Replace(SQLParams, "[2]", "'" & MakeSQLText([ParamArray](1)) & "'")
               End If
            Else
               SQLParams = Replace(SQLParams, "[2]", MakeSQLNumber([ParamArray](1)))
            End If
         Else
            If DataType = "A" Or DataType = "D" Then
               ' LIKE templates get the escaped text without added quotes, leaving the template to
               ' supply quotes and wildcards. Otherwise, template "= [1]" with text "it's" becomes
               ' = 'it''s'.
               If InStr(SQLWord, "LIKE") > 0 Then
                  SQLParams = Replace(SQLWord, "[1]", MakeSQLText([ParamArray](0)))
               ElseIf DataType = "D" Then
                  SQLParams = Replace(SQLWord, "[1]", [ParamArray](0))
               Else
                  SQLParams = Replace(SQLWord, "[1]", "'" & MakeSQLText([ParamArray](0)) & "'")
               End If
            Else
               SQLParams = Replace(SQLWord, "[1]", MakeSQLNumber([ParamArray](0)))
            End If
         End If

         ' Output lags one row. Each row appends the previous row's conjunction, column and SQL,
         ' and the last row is appended after the loop. "Not Specified" is removed from the SQL,
         ' and an "or" followed by an "and" gets one extra trailing space.
         If PreviousColumnName <> "" Then
            If PreviousConjunction = "and" And Conjunction = "or" Then
               WHEREClauseString.Append(" " & PreviousConjunction & " " & PreviousColumnName & " " & Replace(PreviousSQL, "Not Specified", ""))
            Else
               If Conjunction = "and" And PreviousConjunction = "or" Then
                  WHEREClauseString.Append(" " & PreviousConjunction & " " & PreviousColumnName & " " & Replace(PreviousSQL, "Not Specified", "") & " ")
               Else
                  WHEREClauseString.Append(" " & PreviousConjunction & " " & PreviousColumnName & " " & Replace(PreviousSQL, "Not Specified", ""))
               End If
            End If
         End If
         PreviousConjunction = Conjunction
         PreviousColumnName = ColumnName
         PreviousSQL = SQLParams

      End While
      ' Drops the first character, which is the space before an empty conjunction on the first
      ' row. With no detail rows the builders are empty and this throws.
      FilterDescriptionString.Remove(0, 1)
      FilterDescriptionTextOnlyString.Remove(0, 1)

      ' Appends the final row held back by the lagged loop.
      If Conjunction <> "or" Then
         WHEREClauseString.Append(" " & Conjunction & " " & ColumnName & " " & Replace(SQLParams, "Not Specified", ""))
      Else
         WHEREClauseString.Append(" " & Conjunction & " " & ColumnName & " " & Replace(SQLParams, "Not Specified", ""))
      End If

      RDAReader.Close()

      SQL.Remove(0, SQL.Length)
      SQL.Append("UPDATE Filter ")
      SQL.Append("SET ")
      SQL.Append("FilterDescription = '" & MakeSQLText(FilterDescriptionString.ToString) & "', ")
      SQL.Append("FilterDescriptionTextOnly = '" & MakeSQLText(FilterDescriptionTextOnlyString.ToString) & "' ")
      SQL.Append("WHERE FilterID = '" & MakeSQLText(FilterID) & "'")
      RDACmd.CommandText = SQL.ToString
      RDACmd.ExecuteNonQuery()

      ' The WHERE clause goes in as a parameter, not spliced into the SQL. It is trimmed of spaces
      ' only, so a non-empty first conjunction stays at its start.
      RDACmd.CommandText = "UPDATE Filter SET WHEREClause = " & ParameterString & " WHERE FilterID = '" & MakeSQLText(FilterID) & "'"
      Dim WHEREClauseParm As Object = RDACmd.CreateParameter()
      With WHEREClauseParm
         .ParameterName = ParameterString
         .Direction = ParameterDirection.Input
         .Size = 65535
         .Value = WHEREClauseString.ToString.Trim(" "c)
      End With
      ' Clears parameters left on the shared command, so the marker is bound to this one value.
      RDACmd.Parameters.Clear()
      RDACmd.Parameters.Add(WHEREClauseParm)
      RDACmd.ExecuteNonQuery()

      ' UpdateDateTimeField clears and replaces the command's parameters itself.
      UpdateDateTimeField(RDACmd, ParameterString, "Filter", "LastSavedDate", "FilterID='" & MakeSQLText(FilterID) & "'", Now())

      RDAConn.Close()
      RDAReader = Nothing
      RDACmd.Dispose()
      RDAConn.Dispose()

      ' Returns the untrimmed clause, which may differ in leading and trailing spaces from the
      ' stored one.
      Return WHEREClauseString.ToString

   End Function

   ' Given a WHEREValue, the WHERE clause ends with the column it is compared with ("UserID="), and
   ' the value goes in as a parameter.
   Public Function UpdateDateTimeField(ByRef MyCommand As IDbCommand, ByVal ParameterString As String, ByVal TableName As String, ByVal FieldName As String, ByVal WHEREClause As String, ByVal DateTimeValue As DateTime, Optional ByVal WHEREValue As Object = Nothing) As Boolean

      Dim SQLParm As IDataParameter

      Try
         ' With WHEREClause "UserID=", ParameterString "@p1" and a WHEREValue, the SQL ends as
         ' "... SET F = @p1 WHERE UserID=@p2". For "?" providers both markers are "?", filled in
         ' order.
         MyCommand.CommandText = "UPDATE " & TableName & " SET " & FieldName & " = " & ParameterString & " WHERE " & WHEREClause
         SQLParm = MyCommand.CreateParameter()
         SQLParm.ParameterName = ParameterString
         SQLParm.Direction = ParameterDirection.Input
         SQLParm.DbType = DbType.DateTime
         SQLParm.Value = DateTimeValue
         ' Earlier parameters on the shared command are dropped, so the date is always the first
         ' parameter.
         MyCommand.Parameters.Clear()
         MyCommand.Parameters.Add(SQLParm)
         If Not WHEREValue Is Nothing Then MyCommand.CommandText &= AddSQLParameter(MyCommand, ParameterString, WHEREValue)
         MyCommand.ExecuteNonQuery()

         Return True
      Catch
         ' Any failure, including one from building or executing the command, returns False with
         ' no detail.
         Return False
      End Try

   End Function

   ''' <summary>
   ''' Accepts a 14-character code with dashes at positions 4 and 9 when the character codes of the
   ''' other 12 characters sum to a multiple of 28. Any multiple of 28 is also a multiple of 14, so
   ''' the second test never changes the result. A sum of 1680 = 60 × 28 passes.
   ''' </summary>
   Public Function ValidateLicenseCode(ByVal LicenseCode As String) As Boolean

      Dim Value As Boolean = False
      Dim Sum As Long = 0

      If LicenseCode.Length = 14 Then
         If LicenseCode.Chars(4) = "-" And LicenseCode.Chars(9) = "-" Then
            Sum += Asc(LicenseCode.Chars(0))
            Sum += Asc(LicenseCode.Chars(1))
            Sum += Asc(LicenseCode.Chars(2))
            Sum += Asc(LicenseCode.Chars(3))
            Sum += Asc(LicenseCode.Chars(5))
            Sum += Asc(LicenseCode.Chars(6))
            Sum += Asc(LicenseCode.Chars(7))
            Sum += Asc(LicenseCode.Chars(8))
            Sum += Asc(LicenseCode.Chars(10))
            Sum += Asc(LicenseCode.Chars(11))
            Sum += Asc(LicenseCode.Chars(12))
            Sum += Asc(LicenseCode.Chars(13))
            If Sum Mod 28 = 0 And Sum Mod 14 = 0 Then
               Value = True
            End If
         End If
      End If

      Return Value

   End Function

#End Region

#Region "Structures"

   ''' <summary>
   ''' Dim fields in a Structure are Public.
   ''' </summary>
   Structure DrillDownParamsType
      Dim FieldName As String
      Dim DataType As String
      Dim [Operator] As String
      Dim Values As String
   End Structure

   Structure DrillDownType
      Dim DrillDownToID As String
      Dim DrillDownParamsCount As Integer
      Dim DrillDownParams() As DrillDownParamsType
      Dim DrillDownOtherValues As String
      ''' <summary>
      ''' StringBuilder is a reference type, so copies of a DrillDownType share one builder, and
      ''' appending through either copy changes both.
      ''' </summary>
      Dim DrillDownWHEREClause As System.Text.StringBuilder
      Dim DrillDownFilterDescription As String

   End Structure

#End Region

End Module
