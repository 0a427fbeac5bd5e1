Imports System
Imports System.Data
Imports System.Text
Imports System.Web.UI

Public Class SelectReport
  Inherits Page

  ''' <summary>
  ''' Writes the report selection form straight to the response: a data source list, the user's
  ''' reports and filters for the chosen data source, output format choices, the Generate Report
  ''' buttons, and a script array of filter descriptions. All queries share one connection and one
  ''' command whose text is swapped between them, and each reader is closed before the next
  ''' ExecuteReader.
  ''' </summary>
  Sub Main()
    Dim conApp As IDbConnection
    Dim cmdApp As IDbCommand
    Dim rdrApp As IDataReader
    ' The three counters drive the default SELECTED options and later decide whether the Generate
    ' Report buttons are disabled.
    Dim iFilterNum As Int32, iNumDataSources As Int32, iNumReports As Int32, iNumFilters As Int32
    ' sIsOnline stays Nothing unless a listed data source is chosen below; only the value "N"
    ' disables the buttons.
    Dim sFilterDescriptions() As String, sDataSourceID As String, sIsOnline As String
    Dim sSQL As New StringBuilder("")

    Try

      'Make sure user is logged on
      If Session("User.UserID") = "" Then
        ' When the session has no user ID, buffered output is dropped and the logon page is
        ' rendered in place of this one.
        Response.Clear()
        Server.Execute("Logon.aspx")
        Exit Sub
      End If

      sDataSourceID = Request.QueryString("DataSourceID")

      'Assign blank query string values to values from session variable
      If sDataSourceID = "" Then
        ' The data source is resolved in order: query string, then the session's LastDataSourceID,
        ' then the first listed row in the loop below.
        sDataSourceID = CType(Session("LastDataSourceID"), String)
      End If

      'Create objects
      GetDataObjects(ApplicationDataProviderName, conApp, cmdApp, "?")

      'Open Connection
      conApp.ConnectionString = ApplicationConnectionString
      ' The connection and command are used right after GetDataObjects, so that call must leave
      ' both set.
      conApp.Open()

      'Set Command Objects Connection To Opened Connection
      cmdApp.Connection = conApp

      'Get Available Data Sources
      If Session("User.AccessAllDataSources") = "Y" Then
        ' Users allowed all data sources see every source; others see only the sources linked to
        ' their user ID in UserDataSource.
        sSQL.Append("SELECT DataSourceID,DataSourceName,IsOnline FROM DataSource ORDER BY DataSourceName")
      Else
        ' Each single quote in the user ID is doubled so the value stays inside the SQL string
        ' literal.
        sSQL.Append("SELECT uds.DataSourceID,ds.DataSourceName,ds.IsOnline FROM UserDataSource uds INNER JOIN DataSource ds ON uds.DataSourceID = ds.DataSourceID WHERE uds.UserID = '" & Replace(CStr(Session("User.UserID")), "'", "''") & "' ORDER BY ds.DataSourceName")
      End If

      'Write out beginning of page
      Response.Write("<BR>")

      ' Every field written up to the closing FORM tag is posted to GenerateReport.aspx; browsers
      ' leave disabled controls such as OutputFileName out of the post.
      Response.Write("<FORM NAME='MainForm' ACTION='GenerateReport.aspx' METHOD='POST'>" & vbNewLine)
      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)

      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD STYLE='width:500'><B>Select a Data Source:</B><BR>")
      Response.Write("<SELECT ID=DataSourceID NAME=DataSourceID SIZE=1 STYLE='width:500' onChange=changeDataSource()>" & vbNewLine)

      'Change command object's statement to the SQL sting
      cmdApp.CommandText = sSQL.ToString

      ' Rows are counted as they are read so the first row can be spotted for the default
      ' selection.
      iNumDataSources = 0

      'Run SELECT statement and pull off results
      rdrApp = cmdApp.ExecuteReader

      Do While rdrApp.Read
        iNumDataSources += 1

        ' Online sources ("Y") get a plain option; any other value gets the RedFont class, and
        ' exactly "N" also adds the (Not Available) suffix below.
        If rdrApp("IsOnline") = "Y" Then
          Response.Write("<OPTION VALUE='" & rdrApp("DataSourceID") & "'")
        Else
          Response.Write("<OPTION CLASS=RedFont VALUE='" & rdrApp("DataSourceID") & "'")
        End If

        'Find the proper existing DataSourceID
        If sDataSourceID <> "" And rdrApp("DataSourceID") = sDataSourceID Then
          Response.Write(" SELECTED")
          sIsOnline = rdrApp("IsOnline")
        End If

        'Set the first variable to be the default DataSourceID if the query string value is not passed in
        If iNumDataSources = 1 And sDataSourceID = "" Then
          sDataSourceID = rdrApp("DataSourceID")          'Note we need to do this in order to set the appropriate variables
          sIsOnline = rdrApp("IsOnline")
          Response.Write(" SELECTED")
        End If

        Response.Write(">" & Server.HtmlEncode(rdrApp("DataSourceName")))

        If rdrApp("IsOnline") = "N" Then
          Response.Write("  &nbsp;(Not Available)")
        End If

        Response.Write("</OPTION>" & vbNewLine)
      Loop

      ' The reader is closed before the shared command runs its next query.
      rdrApp.Close()

      Response.Write("</SELECT></TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)

      Response.Write("</TABLE>" & vbNewLine)

      'Add The Reports SELECTBOX

      'Write out beginning of page
      Response.Write("<BR>")

      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD CLASS=Header>&nbsp;<B>Select a Report:</B></TD>" & vbNewLine)
      Response.Write("<TD CLASS=Header ALIGN=RIGHT><A HREF=JavaScript:designReport()>[Design Report]</A>&nbsp;</TD>" & vbNewLine)
      Response.Write("<TD STYLE='width:20'>&nbsp;</TD>" & vbNewLine)
      Response.Write("<TD STYLE='width:300'>&nbsp;</TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)

      'Set Up Select Statement
      sSQL.Remove(0, sSQL.Length)
      ' Reports are limited to the logged-on user and to the data source resolved above, so a
      ' different data source gives a different list; the StringBuilder is emptied first and
      ' reused.
      sSQL.Append("SELECT ReportID,ReportName FROM Report WHERE UserID='" & Replace(CStr(Session("User.UserID")), "'", "''") & "' AND DataSourceID='" & Replace(sDataSourceID, "'", "''") & "' ORDER BY ReportName")
      cmdApp.CommandText = sSQL.ToString

      'Run SELECT statement and pull off results
      rdrApp = cmdApp.ExecuteReader

      'Generate Reports List
      Response.Write("<TD COLSPAN=2><SELECT ID=ReportID NAME=ReportID STYLE='width:500' SIZE=8>" & vbNewLine)

      iNumReports = 0

      'Loop through Reports
      While rdrApp.Read
        iNumReports += 1
        Response.Write("<OPTION VALUE='" & rdrApp("ReportID") & "'")
        ' A stored LastReportID reselects that report, and if it matches none no option is
        ' pre-selected; without a stored ID the first report is chosen.
        If Not Session("LastReportID") = "" Then          'Find the proper existing Report
          If rdrApp("ReportID") = Session("LastReportID") Then
            Response.Write(" SELECTED")
          End If
        Else          'Set the first variable to be the default Report if LastReportID is not stored in session object.
          If iNumReports = 1 Then
            Response.Write(" SELECTED")
          End If
        End If
        Response.Write(">" & Server.HtmlEncode(rdrApp("ReportName")))
        Response.Write("</OPTION>" & vbNewLine)
      End While

      Response.Write("</SELECT></TD>" & vbNewLine)

      rdrApp.Close()

      Response.Write("<TD STYLE='width:20'>&nbsp;</TD>" & vbNewLine)
      Response.Write("<TD STYLE='vertical-align:top;width:300' ID='ReportDescriptionTD'>&nbsp;</TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)

      Response.Write("<BR>")

      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD COLSPAN=2 CLASS=Header>&nbsp;<B>Select the Filter(s) to Apply to the Report:</B></TD>" & vbNewLine)
      Response.Write("<TD CLASS=Header ALIGN=RIGHT><A HREF=JavaScript:editFilter()>[Edit Filter]</A>&nbsp;<TD>" & vbNewLine)
      Response.Write("<TD STYLE='width:20'>&nbsp;</TD>" & vbNewLine)
      Response.Write("<TD STYLE='width:300'>&nbsp;</TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)

      'Set Up Select Statement
      sSQL.Remove(0, sSQL.Length)
      ' Only filters of type 'U' owned by the user for the same data source are listed.
      sSQL.Append("SELECT FilterID,FilterName,FilterDescription FROM Filter WHERE UserID='" & Replace(CStr(Session("User.UserID")), "'", "''") & "' AND DataSourceID='" & Replace(sDataSourceID, "'", "''") & "' AND FilterType='U' ORDER BY FilterName")
      cmdApp.CommandText = sSQL.ToString

      'Run SELECT statement and pull off results
      rdrApp = cmdApp.ExecuteReader

      'Generate Filters List
      Response.Write("<TD COLSPAN=3 STYLE='vertical-align:top'><SELECT MULTIPLE ID=FilterID NAME=FilterID STYLE='width:500' SIZE=8 onChange=showFilterDescription()>" & vbNewLine)

      iNumFilters = 0

      'Loop through filters
      While rdrApp.Read
        iNumFilters += 1

        ' The array grows by one element per row, so description index i lines up with option
        ' index i in the FilterID list. Example: three filters give indices 0 to 2.
        ReDim Preserve sFilterDescriptions(iNumFilters - 1)

        sFilterDescriptions(iNumFilters - 1) = rdrApp("FilterDescription")

        Response.Write("<OPTION VALUE='" & rdrApp("FilterID") & "'")

        'Select First Filter by Default
        If iNumFilters = 1 Then
          ' Pre-selecting the first filter means the form posts a FilterID whenever filters exist,
          ' unless the user clears the selection.
          Response.Write(" SELECTED")
        End If

        Response.Write(">" & Server.HtmlEncode(rdrApp("FilterName")))
        Response.Write("</OPTION>" & vbNewLine)
      End While

      ' The (All Data) option, value ALL, is added after the loop and has no entry in
      ' sFilterDescriptions; with three filters it sits at option index 3.
      If ApplicationAllowAllDataFilter = "Y" Then
        Response.Write("<OPTION VALUE='ALL' CLASS=GreenFont>(All Data)</OPTION>" & vbNewLine)
      End If

      Response.Write("</SELECT></TD>" & vbNewLine)

      rdrApp.Close()

      Response.Write("<TD STYLE='width:20'>&nbsp;</TD>" & vbNewLine)
      Response.Write("<TD STYLE='vertical-align:top;width:300' ID='FilterDescriptionTD'>&nbsp;</TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)

      Response.Write("<BR>")

      'Write out beginning of page
      Response.Write("<DIV ID=ReportFormatDIV STYLE='position:relative;visibility:visible'>" & vbNewLine)
      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD STYLE='width:150'><B>Select a Report Format:</B></TD>" & vbNewLine)
      Response.Write("<TD><SELECT ID=OutputFormat NAME=OutputFormat SIZE=1 onChange=changeOutputFormat()>" & vbNewLine)
      ' ViewPrint is the default of the seven output formats.
      Response.Write("<OPTION VALUE='ViewPrint' SELECTED>View/Print in Browser</OPTION>" & vbNewLine)
      Response.Write("<OPTION VALUE='Excel'>Excel</OPTION>" & vbNewLine)
      Response.Write("<OPTION VALUE='ExcelNoTotal'>Excel - No Totals</OPTION>" & vbNewLine)
      Response.Write("<OPTION VALUE='PDF'>Adobe Acrobat (PDF)</OPTION>" & vbNewLine)
      Response.Write("<OPTION VALUE='CSV'>Comma-Delimited (CSV)</OPTION>" & vbNewLine)
      Response.Write("<OPTION VALUE='XML'>XML</OPTION>" & vbNewLine)
      Response.Write("<OPTION VALUE='HTML'>HTML File</OPTION>" & vbNewLine)
      Response.Write("</SELECT></TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)
      Response.Write("</DIV>" & vbNewLine)

      'Write out View/Print Options
      Response.Write("<DIV ID=ViewPrintOptionsDIV STYLE='position:relative;visibility:visible;top=10'>" & vbNewLine)
      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD STYLE='width:150'>&nbsp;</TD>" & vbNewLine)
      Response.Write("<TD><INPUT TYPE=CHECKBOX ID=OpenInNewWindow NAME=OpenInNewWindow ENABLED> Open Report in New Browser Window</TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)

      Response.Write("<BR>")

      Response.Write("<TABLE STYLE='width:500' BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button ID=GenerateReportButton1 NAME=GenerateReportButton1 VALUE='Generate Report' TITLE='Click to Generate the Report' onClick=submitForm()")

      'Determine if the Report should be enabled
      If iNumReports = 0 Or (iNumFilters = 0 And ApplicationAllowAllDataFilter = "N") Or sIsOnline = "N" Then
        Response.Write(" DISABLED")
      End If

      Response.Write("></TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)
      Response.Write("</DIV>" & vbNewLine)

      'Write out Other Options
      Response.Write("<DIV ID=OtherOptionsDIV STYLE='position:relative;visibility:hidden;top:-50'>" & vbNewLine)
      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TABLE BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD STYLE='width:150'><B>File Name:</B></TD>" & vbNewLine)
      Response.Write("<TD><INPUT TYPE=TEXT ID=OutputFileName NAME=OutputFileName STYLE='width:300;' MAXLENGTH=100 DISABLED VALUE='Report1'></TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)

      Response.Write("<BR>")

      Response.Write("<TABLE STYLE='width:500' BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)
      Response.Write("<TD ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button ID=GenerateReportButton2 NAME=GenerateReportButton2 VALUE='Generate Report' onClick=submitForm()")

      ' Unlike the first button, this one ignores the filter count.
      If iNumReports = 0 Or sIsOnline = "N" Then
        Response.Write(" DISABLED")
      End If

      Response.Write("></TD>" & vbNewLine)
      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)
      Response.Write("</DIV>" & vbNewLine)

      Response.Write("</FORM>" & vbNewLine)

      'Write out the Filter Description values
      Response.Write("<SCRIPT LANGUAGE='JavaScript'>" & vbNewLine)
      Response.Write("var filterDescription = new Array();" & vbNewLine)
      ' sFilterDescriptions is still Nothing when no filter row was read, because ReDim never ran,
      ' and UBound on Nothing would throw.
      If Not sFilterDescriptions Is Nothing Then
        For iFilterNum = 0 To UBound(sFilterDescriptions)
          ' Backslashes are escaped first so the backslashes added for quotes and line breaks are
          ' not doubled. Example: a\b'c becomes a\\b\'c inside the single-quoted JavaScript
          ' string.
          Response.Write("filterDescription[" & iFilterNum & "] = '" & Replace(Replace(Replace(Replace(sFilterDescriptions(iFilterNum), "\", "\\"), "'", "\'"), vbCr, "\r"), vbLf, "\n") & "';" & vbNewLine)
        Next
      End If
      Response.Write("</SCRIPT>" & vbNewLine)

      'Close ADO Objects
      conApp.Close()

      'Cleanup
      rdrApp = Nothing
      ' The command and connection are disposed only on this success path.
      cmdApp.Dispose()
      conApp.Dispose()

    Catch ex As Exception
      ' The Err object carries the caught exception's number and description; they are stored in
      ' the session for DisplayError.aspx, which replaces whatever partial HTML was buffered.
      Session("Err.Number") = Err.Number
      Session("Err.Erl") = Err.Erl
      Session("Err.Description") = Err.Description
      ' conApp can still be Nothing if the failure came before GetDataObjects set it.
      If Not conApp Is Nothing Then conApp.Close()
      Response.Clear()
      Server.Execute("DisplayError.aspx")
    End Try
  End Sub

  ''' <summary>
  ''' Writes the shared main menu for a logged-on user, or renders the logon page instead when the
  ''' session has no user ID.
  ''' </summary>
  Sub WriteOutMainMenu()
    If Session("User.UserID") = "" Then
      Response.Clear()
      Server.Execute("Logon.aspx")
    Else
      WriteMainMenu(Request, Response, Session)
    End If
  End Sub

End Class
