Imports System
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Xml

Public Class GenerateReport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Converts TEMP\&lt;name&gt;.HTM into TEMP\&lt;name&gt;.PDF by running the converter
    ''' executable in the HTMLDOC folder, then deletes the HTML input whatever the outcome. Callers
    ''' pass the GUID base name, and a trailing ".htm" is removed so both forms work. Orientation
    ''' "L" adds landscape; any other value leaves the converter's default. A font size of zero or
    ''' less falls back to 8. The return value is whatever Shell reports for the waited run.
    ''' </summary>
    Private Function CreatePDFFile(ByVal FileName As String, ByVal PageOrientation As String, ByVal BaseFontSize As Integer) As Integer
        ' Both folders come from the session's physical application path, so TEMP here is the same
        ' folder GenerateReport writes its .HTM file into.
        Dim HTMLPath As String = Session("AppPhysicalPath") & "\HTMLDOC\"
        Dim TempPath As String = Session("AppPhysicalPath") & "\TEMP\"

        Dim InputFileName As String
        Dim OutputFileName As String
        Dim BaseFileName As String = FileName
        ' A name such as "A1B2.htm" becomes "A1B2" so the extension is not doubled; the HTM input
        ' and the PDF output names below are both built from this base.
        If Right(BaseFileName, 4) = ".htm" Then
            BaseFileName = Left(BaseFileName, Len(BaseFileName) - 4)
        End If
        InputFileName = BaseFileName & ".HTM"
        OutputFileName = BaseFileName & ".PDF"

        ' Options is one space-separated argument string. Every fragment ends with a space so the
        ' next one can be appended directly, and the leading space separates it from the
        ' executable path.
        Dim Options As String
        Options = " --webpage --quiet " _
                        & "--bodyfont Arial " _
                        & "--textcolor #000060 " _
                        & "--headfootfont Helvetica " _
                        & "--headfootsize 7 "

        If PageOrientation = "L" Then
            Options = Options & "--landscape "
        End If

        ' Example: 6 gives "--fontsize 6 ", while 0 or -1 gives "--fontsize 8 ".
        If BaseFontSize > 0 Then
            Options = Options & "--fontsize " & CStr(BaseFontSize) & " "
        Else
            Options = Options & "--fontsize 8 "
        End If

        ' The data directory is the HTMLDOC folder itself, so the executable and its data files
        ' are expected side by side there.
        Options = Options _
            & "--top 36pt " _
            & "--bottom 36pt " _
            & "--left 36pt " _
            & "--right 36pt " _
            & "--header ... " _
            & "--footer D./ " _
            & "--datadir " & HTMLPath

        Dim ShellCommand As String

        ' The resulting command has the shape <HTMLDOC folder>executable <options> -t pdf -f
        ' <TEMP><base>.PDF <TEMP><base>.HTM, with the output named before the input. The paths are
        ' joined without quotes, so the command line only splits into the right arguments when
        ' they contain no spaces.
        ShellCommand = HTMLPath _
            & "ghtmldoc.exe" _
            & Options _
            & " -t pdf -f " _
            & TempPath _
            & OutputFileName _
            & " " _
            & TempPath _
            & InputFileName

        Dim retval As Integer
        ' Shell hides the window and waits up to 600000 ms (ten minutes). With Wait set, it
        ' returns zero when the program finishes in time and the process ID when the wait runs
        ' out. The input file is deleted right afterwards in either case.
        retval = Shell(ShellCommand, AppWinStyle.Hide, True, 600000)
        File.Delete(TempPath & InputFileName)
        CreatePDFFile = retval
    End Function

    Private Function AddQueryParameter(ByVal Command As IDbCommand, ByVal ParameterString As String, ByVal Value As String) As String
        Dim oParam As IDataParameter = Command.CreateParameter
        Dim ParamPrefix As String = Left(ParameterString, 1)
        If ParamPrefix = "?" Then
            oParam.ParameterName = "?"
        Else
            oParam.ParameterName = ParamPrefix & "q" & Command.Parameters.Count.ToString
        End If
        oParam.Direction = ParameterDirection.Input
        ' A Nothing value is stored as an empty string, not as a database null.
        If Value Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = Value
        End If
        Command.Parameters.Add(oParam)
        Return oParam.ParameterName
    End Function

    ''' <summary>
    ''' Builds and runs one report request. It reads ReportID, FilterID (a comma-separated list or
    ''' "ALL") and output options from the posted form, then loads report, filter and column
    ''' metadata from the application database on the first connection. It then opens the report's
    ''' own data source on a second connection and streams rows either to the browser (ViewPrint) or
    ''' to a GUID-named file in TEMP for later download. Summary reports add group subtotals, and
    ''' reports that are not cut off end with totals.
    ''' </summary>
    Sub GenerateReport()
        Dim oResultSet As IDataReader

        Dim oConnection As IDbConnection
        Dim oCommand As IDbCommand
        Dim oConnection2 As IDbConnection
        Dim oCommand2 As IDbCommand
        Dim DataSourceColumns() As ReportModule.DataSourceColumnsType
        Dim DataProviderName As String
        Dim ConnectionString As String
        Dim sFilterAND As String
        Dim SQLGroupBy As String
        Dim SQLOrderBy As String
        Dim SQLSelect As String
        Dim TempPath As String

        Dim DefaultFilterID As String
        Dim DefaultFilterWHEREClause As String
        Dim DefaultFilterLastSavedDate As DateTime
        Dim i, k As Integer

        Dim FilterArray() As String
        ' One builder serves every statement; each use starts by removing its whole content.
        Dim sSQL As New System.Text.StringBuilder("")
        Dim FilterID As String

        Dim ReportID As String
        Dim LastRefreshedDate As DateTime
        Dim ReportType As ReportModule.ReportType
        Dim TableViewName As String
        Dim oParam() As IDataParameter
        Dim ParameterString As String
        Dim ReportFormatString As String

        ' Filled by ReportModule.MakeWHEREClause; each entry becomes one positional or
        ' "p"-numbered parameter on the data query.
        Dim ReportDateClause() As DateTime

        Try

            ' An empty session user means nobody is logged on, so the logon page is rendered in
            ' place of this one and nothing else runs.
            If Session("User.UserID") = "" Then
                Response.Clear()
                Server.Execute("Logon.aspx")
                Return
            End If
            ' Set to 900 seconds, which also leaves room for the wait of up to ten minutes inside
            ' CreatePDFFile.
            Server.ScriptTimeout = 900

            'retrieve and validate information from the form and the database
            If Request.Form("ReportID") = "" Or Request.Form("FilterID") = "" Then
                Server.Execute("SelectReport.aspx")
                Return
            End If
            ReportID = Request.Form("ReportID")
            FilterID = Request.Form("FilterID")
            ' Example: "12,15" gives {"12","15"}, and "ALL" gives {"ALL"}. Element 0 is saved
            ' later as the last used filter.
            FilterArray = FilterID.Split(","c)

            ' ReportType is never created with New, so it is a structure. Its reference-type
            ' members, such as this builder, start as Nothing and must be created before helpers
            ' append to them.
            ReportType.DrillDown.DrillDownWHEREClause = New System.Text.StringBuilder("")

            ' An absent OutputFormat means on-screen output (ViewPrint); any other value produces
            ' a downloadable file.
            If Request.Form("OutputFormat") <> "" Then
                ReportType.OutputFormat = Request.Form("OutputFormat")
            Else
                ReportType.OutputFormat = "ViewPrint"
            End If
            TempPath = Session("AppPhysicalPath") & "\TEMP\"

            ' File formats get a display name (default "Report1") for the download, a fresh GUID
            ' that names the temp file so separate runs do not write the same file, and an
            ' extension. PDF is first written as .HTM and converted at the end. A format not
            ' listed leaves the extension empty.
            If ReportType.OutputFormat <> "ViewPrint" Then
                If Request.Form("OutputFileName") <> "" Then
                    ReportType.OutputFileName = Request.Form("OutputFileName")
                Else
                    ReportType.OutputFileName = "Report1"
                End If
                ReportType.OutputFileGUID = GlobalModule.GenerateGUID()
                Select Case ReportType.OutputFormat
                    Case "Excel", "ExcelNoTotal"
                        ReportType.OutputFileExtension = ".XLS"
                    Case "PDF"
                        ReportType.OutputFileExtension = ".HTM"
                    Case "XML"
                        ReportType.OutputFileExtension = ".XML"
                    Case "HTML"
                        ReportType.OutputFileExtension = ".HTM"
                    Case "CSV"
                        ReportType.OutputFileExtension = ".CSV"
                End Select

            Else
                ' Only presence matters: any non-empty value turns the flag on.
                If Request.Form("OpenInNewWindow") <> "" Then
                    ReportType.OpenInNewWindow = True
                Else
                    ReportType.OpenInNewWindow = False
                End If

            End If

            ' GetDataObjects fills the connection, the command and ParameterString for the named
            ' provider. ParameterString then drives AddQueryParameter's placeholder style on this
            ' connection.
            GetDataObjects(ApplicationDataProviderName, oConnection, oCommand, ParameterString)
            oConnection.ConnectionString = ApplicationConnectionString
            oConnection.Open()

            oCommand.Connection = oConnection
            ' Each statement on oCommand starts by emptying the builder and the parameter list,
            ' because AddQueryParameter numbers from the current count and positional placeholders
            ' depend on order.
            sSQL.Remove(0, sSQL.Length)
            oCommand.Parameters.Clear()
            sSQL.Append("SELECT r.*,ds.LastRefreshedDate FROM Report r INNER JOIN DataSource ds ON ds.DataSourceID = r.DataSourceID WHERE r.ReportID=" & AddQueryParameter(oCommand, ParameterString, ReportID))
            oCommand.CommandText = sSQL.ToString()
            oResultSet = oCommand.ExecuteReader()
            ' The Read result is not checked. An unknown ReportID makes the field reads below
            ' throw, and control passes to the Catch block.
            oResultSet.Read()

            ReportType.DataSourceID = oResultSet("DataSourceID")
            ReportType.ReportName = oResultSet("ReportName")
            ReportType.DetailSummaryFlag = oResultSet("DetailSummaryFlag")
            ReportType.ReportTitle = oResultSet("ReportTitle")
            ReportType.ReportSubTitle = oResultSet("ReportSubTitle")
            ' The placeholder "(no SubTitle)" is shown as a single space, so the subtitle line
            ' stays but is blank.
            If ReportType.ReportSubTitle = "(no SubTitle)" Then ReportType.ReportSubTitle = " "
            LastRefreshedDate = oResultSet("LastRefreshedDate")
            ReportType.LastSavedDate = oResultSet("LastSavedDate")
            ReportType.DrillDown.DrillDownToID = oResultSet("DrillDownToID")

            ' DateDiff gives LastRefreshedDate minus LastSavedDate in seconds. A negative value
            ' means the report was saved after the data source was last refreshed, so its stored
            ' clauses are used. Example: saved at 10:00:05 and refreshed at 10:00:00 gives -5, so
            ' the stored clauses are used; equal times or a later refresh rebuild them.
            If DateDiff(DateInterval.Second, ReportType.LastSavedDate, LastRefreshedDate) < 0 Then
                SQLSelect = oResultSet("SELECTClause")
                ' An empty string stands for no GROUP BY or ORDER BY text when the column is
                ' DBNull.
                SQLGroupBy = IIf(IsDBNull(oResultSet("GROUPBYClause")), "", oResultSet("GROUPBYClause"))
                SQLOrderBy = IIf(IsDBNull(oResultSet("ORDERBYClause")), "", oResultSet("ORDERBYClause"))
                oResultSet.Close()
            Else
                ' The reader is closed before any other statement runs on this connection.
                oResultSet.Close()
                ' Rebuilds the stored clauses, then stamps LastSavedDate with the current time so
                ' the next run can take the stored path. The clauses are read back only after
                ' MakeSQLFromReport has written them.
                GlobalModule.MakeSQLFromReport(ReportID)
                oCommand.Parameters.Clear()
                ' Here the key is embedded as a quoted literal with single quotes doubled; for
                ' example, O'B becomes 'O''B'.
                UpdateDateTimeField(oCommand, ParameterString, "Report", "LastSavedDate", "ReportID='" & Replace(ReportID, "'", "''") & "'", Now())
                oCommand.Parameters.Clear()
                oCommand.CommandText = "SELECT SELECTClause,GROUPBYClause,ORDERBYClause FROM Report WHERE ReportID = " & AddQueryParameter(oCommand, ParameterString, ReportID)
                oResultSet = oCommand.ExecuteReader()
                oResultSet.Read()
                SQLSelect = oResultSet("SELECTClause")
                SQLGroupBy = IIf(IsDBNull(oResultSet("GROUPBYClause")), "", oResultSet("GROUPBYClause"))
                SQLOrderBy = IIf(IsDBNull(oResultSet("ORDERBYClause")), "", oResultSet("ORDERBYClause"))
                oResultSet.Close()
            End If

            'Get the DataSource name and table/view.
            sSQL.Remove(0, sSQL.Length)
            oCommand.Parameters.Clear()
            sSQL.Append("SELECT TableViewName FROM DataSource WHERE DataSourceID=" & AddQueryParameter(oCommand, ParameterString, ReportType.DataSourceID))
            oCommand.CommandText = sSQL.ToString()
            oResultSet = oCommand.ExecuteReader()
            oResultSet.Read()

            ' TableViewName is placed directly after FROM in the data query later.
            TableViewName = oResultSet("TableViewName")

            oResultSet.Close()

            ' For specific filters, each ID gets its own placeholder in the IN list. Two IDs with
            ' prefix "@" give "IN (@q0,@q1)", and with "?" they give "IN (?,?)" bound in array
            ' order. Rows come back sorted by FilterName, not in the order requested.
            If FilterID <> "ALL" Then
                sSQL.Remove(0, sSQL.Length)
                oCommand.Parameters.Clear()
                Dim FilterIDList As New System.Text.StringBuilder("")
                Dim FilterIndex As Integer
                For FilterIndex = 0 To UBound(FilterArray)
                    If FilterIndex > 0 Then FilterIDList.Append(",")
                    FilterIDList.Append(AddQueryParameter(oCommand, ParameterString, FilterArray(FilterIndex)))
                Next
                sSQL.Append("SELECT * FROM Filter WHERE FilterID IN (" & FilterIDList.ToString() & ") ORDER BY FilterName")
                oCommand.CommandText = sSQL.ToString()
                oResultSet = oCommand.ExecuteReader()

                ' Each filter found becomes one entry of ReportType.Filter and appends "<clause>
                ' AND " to sFilterAND. IDs that match no row are dropped. Only when none match
                ' does the user go back to report selection.
                If oResultSet.Read() = True Then
                    i = 0
                    sFilterAND = ""
                    Do
                        ' Filter grows by one entry per row read, so its upper bound ends at the
                        ' number of filters found minus one.
                        ReDim Preserve ReportType.Filter(i)
                        ReportType.Filter(i).FilterID = oResultSet("FilterID")
                        ReportType.Filter(i).FilterName = oResultSet("FilterName")
                        ReportType.Filter(i).FilterType = oResultSet("FilterType")
                        ReportType.Filter(i).LastSavedDate = oResultSet("LastSavedDate")
                        ReportType.Filter(i).FilterWHEREClause = IIf(IsDBNull(oResultSet("WHEREClause")), "", oResultSet("WHEREClause"))
                        ReportType.Filter(i).FilterDescription = IIf(IsDBNull(oResultSet("FilterDescription")), "", oResultSet("FilterDescription"))
                        ReportType.Filter(i).FilterDescriptionTextOnly = IIf(IsDBNull(oResultSet("FilterDescriptionTextOnly")), "", oResultSet("FilterDescriptionTextOnly"))

                        ' This uses the same freshness rule as the report. A clause saved after
                        ' the last refresh is used as stored; otherwise MakeSQLFromFilter rebuilds
                        ' it with type "U".
                        If DateDiff(DateInterval.Second, ReportType.Filter(i).LastSavedDate, LastRefreshedDate) < 0 Then
                            sFilterAND = sFilterAND & oResultSet("WHEREClause") & " AND "
                        Else
                            sFilterAND = sFilterAND & GlobalModule.MakeSQLFromFilter(ReportType.DataSourceID, ReportType.Filter(i).FilterID, "U") & " AND "
                        End If

                        i = i + 1
                    Loop While oResultSet.Read() = True
                Else
                    ' No requested filter exists, so the first connection is released and the user
                    ' returns to report selection.
                    oResultSet.Close()

                    oConnection.Close()
                    oResultSet = Nothing
                    oCommand.Dispose()
                    oConnection.Dispose()
                    Server.Execute("SelectReport.aspx")
                    Return
                End If
                ' Removes the trailing "AND " and then the space left before it. Example: "A=1 AND
                ' B=2 AND " (16 characters) keeps the first 12, "A=1 AND B=2 ", which trims to
                ' "A=1 AND B=2".
                sFilterAND = Trim(Left(sFilterAND, Len(sFilterAND) - 4))
                oResultSet.Close()
            Else
                ' "ALL" adds no condition. A single placeholder filter named "(All Data)" is still
                ' kept, so code that lists filter names always has one entry.
                ReDim ReportType.Filter(0)
                ReportType.Filter(0).FilterID = "ALL"
                ReportType.Filter(0).FilterName = "(All Data)"
                ReportType.Filter(0).FilterType = "U"
                ReportType.Filter(0).FilterWHEREClause = ""
                ReportType.Filter(0).FilterDescription = ""
                ReportType.Filter(0).FilterDescriptionTextOnly = ""
                sFilterAND = ""
            End If

            ' Stores the data source, the report and the first filter of this run in the session.
            Session("LastDataSourceID") = ReportType.DataSourceID
            Session("LastReportID") = ReportID
            Session("LastFilterID") = FilterArray(0)

            sSQL.Remove(0, sSQL.Length)
            oCommand.Parameters.Clear()
            sSQL.Append("SELECT ds.ConnectionString,dp.DataProviderName FROM DataSource ds INNER JOIN DataProvider dp ON dp.DataProviderID = ds.DataProviderID WHERE ds.DataSourceID=" & AddQueryParameter(oCommand, ParameterString, ReportType.DataSourceID))
            oCommand.CommandText = sSQL.ToString()
            oResultSet = oCommand.ExecuteReader()
            ' A missing data source row leaves empty provider and connection strings for
            ' GetDataObjects and the second connection.
            If oResultSet.Read() = True Then
                ConnectionString = oResultSet("ConnectionString")
                DataProviderName = oResultSet("DataProviderName")
            Else
                ConnectionString = ""
                DataProviderName = ""
            End If
            oResultSet.Close()


            'Get DEFAULT Filter for this report - to be used internally
            sSQL.Remove(0, sSQL.Length)
            oCommand.Parameters.Clear()
            ' Looks up this user's default filter (type 'B') for the report's data source; only
            ' the first matching row is read.
            sSQL.Append("SELECT FilterID,LastSavedDate,WHEREClause FROM Filter " _
                    & "WHERE UserID=" & AddQueryParameter(oCommand, ParameterString, CStr(Session("User.UserID"))) & " " _
                    & "AND DataSourceID=" & AddQueryParameter(oCommand, ParameterString, ReportType.DataSourceID) & " " _
                    & "AND FilterType='B'")
            oCommand.CommandText = sSQL.ToString()
            oResultSet = oCommand.ExecuteReader()
            If oResultSet.Read Then
                DefaultFilterID = oResultSet("FilterID")
                DefaultFilterLastSavedDate = oResultSet("LastSavedDate")
                ' Unlike the report and filter checks, equal timestamps count as current here. A
                ' clause saved at or after the last refresh is trimmed and used; otherwise
                ' MakeSQLFromFilter rebuilds it with type "B". Without a default filter the clause
                ' is empty.
                If DefaultFilterLastSavedDate >= LastRefreshedDate Then
                    DefaultFilterWHEREClause = IIf(IsDBNull(oResultSet("WHEREClause")), "", Trim(oResultSet("WHEREClause")))
                Else
                    DefaultFilterWHEREClause = GlobalModule.MakeSQLFromFilter(ReportType.DataSourceID, DefaultFilterID, "B")
                End If
            Else
                DefaultFilterWHEREClause = ""
            End If
            oResultSet.Close()

            ' For file formats this response is a progress page inside a frame of the calling
            ' page. On load it clears the parent's StatusDIV. Its Download button re-enables
            ' GenerateReportButton2, hides SubmitFrame and points it at DownloadReport.aspx. Flush
            ' sends this part at once, while the body and SPAN stay open until the completion or
            ' error text at the end.
            If ReportType.OutputFormat <> "ViewPrint" Then
                Response.Write("<HTML><HEAD><TITLE>Generate Report</TITLE>" & vbNewLine)
                Response.Write("<SCRIPT LANGUAGE='JavaScript'>" & vbNewLine)
                Response.Write("var downloaded = false;" & vbNewLine)
                Response.Write("function doDownload()" & vbNewLine)
                Response.Write("{" & vbNewLine)
                Response.Write("     parent.document.getElementById('GenerateReportButton2').disabled=false;" & vbNewLine)
                Response.Write("     parent.document.getElementById('SubmitFrame').style.visibility='hidden';" & vbNewLine)
                Response.Write("     parent.document.getElementById('SubmitFrame').src = 'DownloadReport.aspx';" & vbNewLine)
                Response.Write("}" & vbNewLine)
                Response.Write("function hideProgressBar()" & vbNewLine)
                Response.Write("{" & vbNewLine)
                Response.Write("        parent.document.getElementById('StatusDIV').innerHTML = '';" & vbNewLine)
                Response.Write("        parent.document.getElementById('StatusDIV').style.visibility='hidden';" & vbNewLine)
                Response.Write("}" & vbNewLine)
                Response.Write("</SCRIPT>" & vbNewLine)
                Response.Write("</HEAD><BODY STYLE='margin-left:0' onLoad='hideProgressBar()'>" & vbNewLine)
                Response.Write("<SPAN STYLE='font-family: Arial, Sans-Serif; font-size: 8pt; font-weight: bold; color: #000060;'>")
                Response.Flush()
            End If

            'Get all available Datasource columns for report.
            sSQL.Remove(0, sSQL.Length)
            oCommand.Parameters.Clear()
            sSQL.Append("SELECT ColumnName,Description,DataType FROM DataSourceColumns WHERE DataSourceID=" & AddQueryParameter(oCommand, ParameterString, ReportType.DataSourceID) _
                & " ORDER BY ColumnName")
            oCommand.CommandText = sSQL.ToString()
            oResultSet = oCommand.ExecuteReader()
            Dim ColumnNum As Integer = 0
            ' Builds the column list for drill-down handling, sorted by ColumnName; it stays
            ' Nothing when the data source has no columns.
            While oResultSet.Read()

                ' The array grows by one per row, so it holds exactly the columns read.
                ReDim Preserve DataSourceColumns(ColumnNum)

                DataSourceColumns(ColumnNum).ColumnName = oResultSet("ColumnName")
                DataSourceColumns(ColumnNum).Description = oResultSet("Description")
                DataSourceColumns(ColumnNum).DataType = oResultSet("DataType")
                ColumnNum = ColumnNum + 1

            End While
            oResultSet.Close()

            'Retrieve the field tags and headings to be used in the report.
            sSQL.Remove(0, sSQL.Length)
            oCommand.Parameters.Clear()
            ' Returns one row per report column, in ColumnNumber order. This order must match the
            ' column order of the stored SELECT clause, because row values are later read by
            ' position k.
            sSQL.Append("SELECT rd.*,dsc.Description,dsc.DataType,dsc.IsCurrency,dsc.Decimals,dsc.Width,dsc.Heading " _
                    & "FROM ReportDetail rd INNER JOIN DataSourceColumns dsc " _
                        & "ON dsc.ColumnName = rd.ColumnName " _
                    & "WHERE rd.ReportID=" & AddQueryParameter(oCommand, ParameterString, ReportID) & " " _
                        & "AND dsc.DataSourceID=" & AddQueryParameter(oCommand, ParameterString, ReportType.DataSourceID) & " " _
                    & "ORDER BY rd.ColumnNumber")
            oCommand.CommandText = sSQL.ToString()
            oResultSet = oCommand.ExecuteReader()
            ' The counters start at zero for this report; NumReportFields - 1 is the index of the
            ' entry being filled.
            ReportType.NumReportFields = 0
            ReportType.NumGroups = 0
            ReportType.TotalWidth = 0
            While oResultSet.Read()
                ReportType.NumReportFields = ReportType.NumReportFields + 1
                ReDim Preserve ReportType.ReportFields(ReportType.NumReportFields)
                ReportType.ReportFields(ReportType.NumReportFields - 1).FieldName = oResultSet("ColumnName")
                ReportType.ReportFields(ReportType.NumReportFields - 1).Description = oResultSet("Description")
                ReportType.ReportFields(ReportType.NumReportFields - 1).OrderBy = oResultSet("OrderBy")
                ReportType.ReportFields(ReportType.NumReportFields - 1).GroupBy = oResultSet("GroupBy")
                ' Counts the columns marked GroupBy "Y"; the count is reduced by one after the
                ' loop.
                If oResultSet("GroupBy") = "Y" Then
                    ReportType.NumGroups = ReportType.NumGroups + 1
                End If
                ReportType.ReportFields(ReportType.NumReportFields - 1).Total = oResultSet("Total")
                ReportType.ReportFields(ReportType.NumReportFields - 1).DataType = oResultSet("DataType")
                ReportType.ReportFields(ReportType.NumReportFields - 1).IsCurrency = oResultSet("IsCurrency")
                ReportType.ReportFields(ReportType.NumReportFields - 1).Decimals = oResultSet("Decimals")
                ReportType.ReportFields(ReportType.NumReportFields - 1).Width = oResultSet("Width")
                ' The sum of column widths later selects PDF orientation and font size.
                ReportType.TotalWidth = ReportType.TotalWidth + oResultSet("Width")
                Select Case oResultSet("DataType")
                    Case "A"
                        ReportType.ReportFields(ReportType.NumReportFields - 1).Alignment = "LEFT"
                        ReportType.ReportFields(ReportType.NumReportFields - 1).FormatString = ""
                    Case "D"
                        ReportType.ReportFields(ReportType.NumReportFields - 1).Alignment = "CENTER"
                        ReportType.ReportFields(ReportType.NumReportFields - 1).FormatString = GlobalModule.FormattingDateFormat
                    ' The numeric format uses a thousands separator, then one zero per decimal
                    ' place. With the currency flag, the symbol is escaped with a backslash so
                    ' Format prints it literally, placed before or after the number according to
                    ' FormattingCurrencyPosition. Example: Decimals 2 and symbol "$" on the right
                    ' give "#,##0.00 \$". CSV and XML never get the symbol. A data type other than
                    ' A, D or N leaves alignment and format unset.
                    Case "N"
                        ReportType.ReportFields(ReportType.NumReportFields - 1).Alignment = "RIGHT"
                        ReportFormatString = "#,##0"
                        If oResultSet("Decimals") > 0 Then
                            ReportFormatString = ReportFormatString & "."
                            For i2 As Integer = 1 To oResultSet("Decimals")
                                ReportFormatString = ReportFormatString & "0"
                            Next
                        End If
                        If oResultSet("IsCurrency") = "Y" And ReportType.OutputFormat <> "CSV" And ReportType.OutputFormat <> "XML" Then
                            If GlobalModule.FormattingCurrencyPosition = "Right" Then
                                ReportFormatString = ReportFormatString & " \" & GlobalModule.FormattingCurrencySymbol
                            Else
                                ReportFormatString = "\" & GlobalModule.FormattingCurrencySymbol & " " & ReportFormatString
                            End If
                        End If
                        ReportType.ReportFields(ReportType.NumReportFields - 1).FormatString = ReportFormatString

                End Select

                ReportType.ReportFields(ReportType.NumReportFields - 1).Heading = oResultSet("Heading")

            End While

            oResultSet.Close()

            ' All metadata is loaded, so the application database connection is closed before the
            ' report query runs against the data source.
            oConnection.Close()
            oConnection.Dispose()

            ' Example: three columns with GroupBy "Y" leave NumGroups at 2, so group levels 0 and
            ' 1 are tracked from row positions 0 and 1. With no group columns it becomes -1, and
            ' every group loop is skipped.
            ReportType.NumGroups = ReportType.NumGroups - 1
            ' Fills ReportType.DrillDown from the request, using the data source column list.
            GetDrillDownParams(ReportType.DrillDown, DataSourceColumns, Request)

            GetDataObjects(DataProviderName, oConnection2, oCommand2, ParameterString)
            oConnection2.ConnectionString = ConnectionString

            oConnection2.Open()

            oCommand2.Connection = oConnection2

            sSQL.Remove(0, sSQL.Length)
            ' The stored SELECT clause is appended after the keyword added here. MakeWHEREClause
            ' receives the user, the default filter clause, the combined filters and the
            ' placeholder style, and returns date values in ReportDateClause. GROUP BY and ORDER
            ' BY text is appended exactly as stored, so empty strings add only a space.
            sSQL.Append("SELECT ")

            sSQL.Append(SQLSelect & " ")
            sSQL.Append("FROM " & TableViewName & " ")
            sSQL.Append(ReportModule.MakeWHEREClause(Session("User.UserID"), ReportType, _
                        DefaultFilterWHEREClause, sFilterAND, ParameterString, ReportDateClause))

            sSQL.Append(SQLGroupBy & " ")
            sSQL.Append(SQLOrderBy & " ")

            oCommand2.CommandText = sSQL.ToString()

            ' Adds one parameter per returned date, named prefix & "p" & index (for example "@p0",
            ' "@p1") or "?" for positional providers. The WHERE text binds to them only if it uses
            ' these names or this order.
            If Not ReportDateClause Is Nothing Then
                oCommand2.Parameters.Clear()
                Dim p As Integer
                For p = 0 To UBound(ReportDateClause, 1)
                    ReDim Preserve oParam(p)
                    oParam(p) = oCommand2.CreateParameter
                    Dim ParamPrefix As String = Left(ParameterString, 1)
                    If ParamPrefix = "?" Then
                        oParam(p).ParameterName = "?"
                    Else
                        oParam(p).ParameterName = ParamPrefix & "p" & p.ToString
                    End If
                    oParam(p).Direction = Data.ParameterDirection.Input
                    oParam(p).Value = ReportDateClause(p)
                    oCommand2.Parameters.Add(oParam(p))
                Next
            End If

            'GENERATE THE REPORT!
            Select Case ReportType.OutputFormat

                ' ViewPrint needs no setup, because output goes straight to Response.
                Case "ViewPrint"
                    'Written directly to the browser

                Case "Excel", "ExcelNoTotal"
                    'Create the Excel file

                    ReportType.oExcel.oExcel = New Aspose.Excel.Excel(MapPath("bin") & "\Aspose.Excel.lic", Me)
                    ' Excel file must be initialized on page that has a valid HttpResponse object

                    ReportType.oExcel.oSheet = ReportType.oExcel.oExcel.Worksheets(System.Convert.ToInt16(0))
                    ReportType.oExcel.oCells = ReportType.oExcel.oSheet.Cells
                    ReportType.oExcel.oStyles = ReportType.oExcel.oExcel.Styles

                Case "XML"
                    'Create an output file and writer.
                    ReportType.xw = New XmlTextWriter(File.CreateText(TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension))
                    'Use indentation for human readability

                    ReportType.xw.Formatting = Formatting.Indented
                    ReportType.xw.WriteStartDocument(True)

                ' CSV, HTML and PDF are written as text to TEMP\<GUID><extension>. For PDF this is
                ' the .HTM that CreatePDFFile converts later.
                Case Else
                    'Create an text output file.
                    ReportType.tw = File.CreateText(TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension)

            End Select
            'Setup report styles to be used later - Font, Size, Style
            SetReportStyles(ReportType)

            ReportType.LastRowType = "" 'This will be set to "H" or "D"

            ' Holds the grand totals per column, accumulated only for numeric columns.
            ReDim ReportType.Totals(ReportType.NumReportFields)

            ' The report date is taken once, with the configured date format, just before the
            ' header is written.
            ReportType.ReportDate = Format(Now, GlobalModule.FormattingDateFormat)
            WriteReportHeader(ReportType, Request, Response, Session)

            ' The data query runs only after the header has been written, so header output comes
            ' before any row.
            oResultSet = oCommand2.ExecuteReader()

            ' "S" is a summary report with group breaks and subtotals, and "D" is a detail report
            ' with grand totals only. Any other flag writes no rows and goes straight to the
            ' closing section.
            Select Case ReportType.DetailSummaryFlag

                Case "S"

                    ' SubTotals is indexed by group level and column. LastValue keeps the previous
                    ' row's formatted values.
                    ReDim ReportType.SubTotals(ReportType.NumGroups, ReportType.NumReportFields)
                    ReDim ReportType.GroupByCurrentValue(ReportType.NumGroups)
                    ReDim ReportType.GroupByLastValue(ReportType.NumGroups)
                    ReDim ReportType.LastValue(ReportType.NumReportFields)
                    If oResultSet.Read() = True Then

                        ' Group handling is skipped for CSV and XML, since InStr finds those names
                        ' in "CSV/XML/". The first row seeds the last-seen group keys, so it does
                        ' not trigger a subtotal before any data.
                        If InStr("CSV/XML/", ReportType.OutputFormat) = 0 Then
                            For ReportType.GroupNum = 0 To ReportType.NumGroups - 1
                                ReportType.GroupByLastValue(ReportType.GroupNum) = ""
                                For ReportType.GroupNum2 = 0 To ReportType.GroupNum
                                    ' Keys are cumulative: level g joins the values at positions 0
                                    ' to g, each prefixed by "_". Example: a row starting
                                    ' ("East","NY") gives "_East" for level 0 and "_East_NY" for
                                    ' level 1, so a change in an outer value also changes every
                                    ' inner key.
                                    ReportType.GroupByLastValue(ReportType.GroupNum) = ReportType.GroupByLastValue(ReportType.GroupNum) & "_" & oResultSet(ReportType.GroupNum2)
                                Next ReportType.GroupNum2
                            Next ReportType.GroupNum
                            For k = 0 To ReportType.NumReportFields - 1
                                Select Case ReportType.ReportFields(k).DataType
                                    Case "A"
                                        ' Alphanumeric and date values use the field's format
                                        ' string. A numeric DBNull is shown as 0 in that format,
                                        ' for example "0.00" for two decimals.
                                        ReportType.LastValue(k) = Format(oResultSet(k), ReportType.ReportFields(k).FormatString)
                                    Case "D"
                                        ReportType.LastValue(k) = Format(oResultSet(k), ReportType.ReportFields(k).FormatString)
                                    Case "N"
                                        ReportType.LastValue(k) = Format(IIf(IsDBNull(oResultSet(k)) = True, 0, oResultSet(k)), ReportType.ReportFields(k).FormatString)
                                End Select
                            Next k
                        End If


                        Do
                            If InStr("CSV/XML/", ReportType.OutputFormat) = 0 Then
                                For ReportType.GroupNum = 0 To ReportType.NumGroups - 1
                                    ReportType.GroupByCurrentValue(ReportType.GroupNum) = ""
                                    For ReportType.GroupNum2 = 0 To ReportType.GroupNum
                                        ReportType.GroupByCurrentValue(ReportType.GroupNum) = ReportType.GroupByCurrentValue(ReportType.GroupNum) & "_" & oResultSet(ReportType.GroupNum2)
                                    Next ReportType.GroupNum2
                                Next ReportType.GroupNum
                                ' Breaks are checked from the innermost level outwards, so inner
                                ' subtotals are written before outer ones. GroupNum is a
                                ' ReportType member, so WriteReportSubTotal receives the current
                                ' level through it. After writing, the level's key is updated and
                                ' its subtotals reset to zero. Example: going from ("East","NY")
                                ' to ("West","LA") changes both keys, so the level 1 subtotal is
                                ' written, then level 0.
                                For ReportType.GroupNum = ReportType.NumGroups - 1 To 0 Step -1
                                    If ReportType.GroupByCurrentValue(ReportType.GroupNum) <> ReportType.GroupByLastValue(ReportType.GroupNum) Then
                                        WriteReportSubTotal(ReportType, Response, Session)
                                        ReportType.GroupByLastValue(ReportType.GroupNum) = ReportType.GroupByCurrentValue(ReportType.GroupNum)
                                        For k = 0 To ReportType.NumReportFields - 1
                                            ReportType.SubTotals(ReportType.GroupNum, k) = 0
                                        Next k
                                    End If
                                Next ReportType.GroupNum

                            End If

                            ' The current row is written before it is added to the subtotals, so a
                            ' subtotal written for a break never includes the row that caused the
                            ' break.
                            WriteReportDetail(oResultSet, ReportType, Response, Session)

                            If InStr("CSV/XML/", ReportType.OutputFormat) = 0 Then
                                ' Each numeric value is added to every group level and to the
                                ' grand total; DBNull counts as 0.
                                For ReportType.GroupNum = 0 To ReportType.NumGroups - 1

                                    For k = 0 To ReportType.NumReportFields - 1
                                        If ReportType.ReportFields(k).DataType = "N" Then
                                            ReportType.SubTotals(ReportType.GroupNum, k) = ReportType.SubTotals(ReportType.GroupNum, k) + IIf(IsDBNull(oResultSet(k)) = True, 0, oResultSet(k))
                                        End If
                                    Next k
                                Next ReportType.GroupNum
                                For k = 0 To ReportType.NumReportFields - 1
                                    If ReportType.ReportFields(k).DataType = "N" Then
                                        ReportType.Totals(k) = ReportType.Totals(k) + IIf(IsDBNull(oResultSet(k)) = True, 0, oResultSet(k))
                                    End If
                                Next k
                                ' LastValue is refreshed after the row is counted, so at the next
                                ' break it still holds the last row of the closing group.
                                For k = 0 To ReportType.NumReportFields - 1
                                    Select Case ReportType.ReportFields(k).DataType
                                        Case "A"
                                            ReportType.LastValue(k) = Format(oResultSet(k), ReportType.ReportFields(k).FormatString)
                                        Case "D"
                                            ReportType.LastValue(k) = Format(oResultSet(k), ReportType.ReportFields(k).FormatString)
                                        Case "N"
                                            ReportType.LastValue(k) = Format(IIf(IsDBNull(oResultSet(k)) = True, 0, oResultSet(k)), ReportType.ReportFields(k).FormatString)
                                    End Select
                                Next k

                            End If

                            ' ViewPrintRowNum is not advanced in this method. Once it passes the
                            ' session's MaxViewPrintRows, a blank row and a red notice are written
                            ' and reading stops. ViewPrint sends the notice to Response, and HTML
                            ' writes it into the file.
                            If (ReportType.OutputFormat = "ViewPrint" Or ReportType.OutputFormat = "HTML") _
                                And ReportType.ViewPrintRowNum > Session("MaxViewPrintRows") Then
                                Select Case ReportType.OutputFormat
                                    Case "ViewPrint"
                                        Response.Write("<TR><TD COLSPAN=" & CStr(ReportType.NumReportFields) & ReportType.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbNewLine)
                                        Response.Write("<TR><TD CLASS=F COLSPAN=" & CStr(ReportType.NumReportFields) & "><FONT COLOR=Red><BR><B>The report exceeded " & Format(Session("MaxViewPrintRows"), "#,##0") _
                                            & " lines, so the remainder of the report will not be displayed in your Browser.<BR><BR>If you want to see the entire report, select a different Report Format such as Adobe Acrobat, Excel, XML, or Comma-Delimited.</B></FONT></TD></TR>" & vbNewLine)
                                        Exit Do
                                    Case "HTML"
                                        ReportType.tw.Write("<TR><TD COLSPAN=" & CStr(ReportType.NumReportFields) & ReportType.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbNewLine)
                                        ReportType.tw.Write("<TR><TD CLASS=F COLSPAN=" & CStr(ReportType.NumReportFields) & "><FONT COLOR=Red><BR><B>The report exceeded " & Format(Session("MaxViewPrintRows"), "#,##0") _
                                            & " lines, so the remainder of the report will not be displayed in your Browser.<BR><BR>If you want to see the entire report, select a different Report Format such as Adobe Acrobat, Excel, XML, or Comma-Delimited.</B></FONT></TD></TR>" & vbNewLine)
                                        Exit Do
                                End Select
                            End If
                            ' Excel stops once ExcelRowNum exceeds 65530. The notice goes into
                            ' column 0 of the row after the current one.
                            If (ReportType.OutputFormat = "Excel" Or ReportType.OutputFormat = "ExcelNoTotal") And ReportType.ExcelRowNum > 65530 Then
                                ReportType.oExcel.oCells(ReportType.ExcelRowNum + 1, 0).PutValue("This report exceeded the maximum number of rows allowed by an Excel sheet.  The remaining rows will not be displayed.")
                                Exit Do
                            End If

                        Loop While oResultSet.Read() = True
                        ' At the end, every level from innermost to outermost gets its final
                        ' subtotal, even after a truncated run.
                        If InStr("CSV/XML/", ReportType.OutputFormat) = 0 Then
                            For ReportType.GroupNum = ReportType.NumGroups - 1 To 0 Step -1
                                WriteReportSubTotal(ReportType, Response, Session)
                            Next ReportType.GroupNum
                        End If

                    Else
                        ' No rows matched, so the buffered output is replaced with a full page
                        ' that names each chosen filter and suggests changing them. File formats
                        ' also get a Close Window button.
                        Response.Clear()
                        Response.Write("<HTML>" & vbNewLine)
                        Response.Write("<HEAD>" & vbNewLine)
                        Response.Write("<LINK REL='stylesheet' HREF='Report-Style.css' TYPE='text/css' media='screen'>" & vbNewLine)
                        Response.Write("<LINK REL='stylesheet' HREF='Menu-Style.css' TYPE='text/css' media='screen'>" & vbNewLine)
                        Response.Write("<SCRIPT LANGUAGE='JavaScript' SRC='MenuFunctions.js'></SCRIPT>" & vbNewLine)
                        Response.Write("</HEAD><BODY>")

                        WriteMainMenu(Request, Response, Session)
                        Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" _
                            & "<TR><TD STYLE='width:10'>&nbsp;</TD></TR><TR><TD CLASS='PageHeader'>GENERATE REPORTS</TD></TR>" & "</TABLE><BR>" & vbNewLine)
                        Response.Write("<SPAN STYLE='font-family: Arial, Sans-Serif; font-size: 9pt; color: #000060;'>")
                        Response.Write("<BR>There were no matching records for the report using the Filter(s) ")
                        ' UBound gives the last index, so a separator goes between names but not
                        ' after the last one. With "ALL" the single name "(All Data)" is shown.
                        For i = 0 To UBound(ReportType.Filter, 1)
                            Response.Write("<B>" & Server.HtmlEncode(ReportType.Filter(i).FilterName) & "</B>")
                            If i < UBound(ReportType.Filter, 1) Then
                                Response.Write(", &nbsp;")
                            End If
                        Next
                        Response.Write(".<BR><BR>")
                        Response.Write("To correct this, change the Filter(s) to have different or fewer constraints or select different Filter(s), and then re-run the Report.<BR><BR>")

                        If ReportType.OutputFormat <> "ViewPrint" Then
                            Response.Write("<BR><BR><INPUT TYPE=BUTTON VALUE='Close Window' onClick=window.close()>" & vbNewLine)
                        End If
                        Response.Write("</SPAN></BODY></HTML>")

                        ' File formats offer nothing to download in this case. The Excel object is
                        ' replaced with an empty one, and XML or text files are closed and
                        ' deleted. ViewPrint needs no file cleanup.
                        oResultSet.Close()
                        oResultSet = Nothing
                        oConnection2.Close()
                        oConnection2.Dispose()
                        Select Case ReportType.OutputFormat
                            Case "Excel", "ExcelNoTotal"
                                ReportType.oExcel = New ReportModule.ExcelObjectType
                                Exit Sub
                            Case "XML"
                                ReportType.xw.Close()
                                File.Delete(TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension)
                            Case "CSV", "HTML", "PDF"
                                ReportType.tw.Close()
                                File.Delete(TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension)
                        End Select
                        Exit Sub
                    End If

                ' For a detail report, every row is written and numeric columns add to the grand
                ' totals. The same row limits and truncation notices apply as in the summary
                ' branch.
                Case "D"
                    If oResultSet.Read() = True Then
                        Do
                            WriteReportDetail(oResultSet, ReportType, Response, Session)

                            For k = 0 To ReportType.NumReportFields - 1
                                If ReportType.ReportFields(k).DataType = "N" Then
                                    ReportType.Totals(k) = ReportType.Totals(k) + IIf(IsDBNull(oResultSet(k)) = True, 0, oResultSet(k))
                                End If

                            Next k

                            If (ReportType.OutputFormat = "ViewPrint" Or ReportType.OutputFormat = "HTML") _
                                And ReportType.ViewPrintRowNum > Session("MaxViewPrintRows") Then

                                Select Case ReportType.OutputFormat
                                    Case "ViewPrint"
                                        Response.Write("<TR><TD COLSPAN=" & CStr(ReportType.NumReportFields) & ReportType.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbNewLine)
                                        Response.Write("<TR><TD CLASS=F COLSPAN=" & CStr(ReportType.NumReportFields) & "><FONT COLOR=Red><BR><B>The report exceeded " & Format(Session("MaxViewPrintRows"), "#,##0") _
                                            & " lines, so the remainder of the report will not be displayed in your Browser.<BR><BR>If you want to see the entire report, select a different Report Format such as Adobe Acrobat, Excel, XML, or Comma-Delimited.</B></FONT></TD></TR>" & vbNewLine)
                                        Exit Do
                                    Case "HTML"
                                        ReportType.tw.Write("<TR><TD COLSPAN=" & CStr(ReportType.NumReportFields) & ReportType.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbNewLine)
                                        ReportType.tw.Write("<TR><TD CLASS=F COLSPAN=" & CStr(ReportType.NumReportFields) & "><FONT COLOR=Red><BR><B>The report exceeded " & Format(Session("MaxViewPrintRows"), "#,##0") _
                                            & " lines, so the remainder of the report will not be displayed in your Browser.<BR><BR>If you want to see the entire report, select a different Report Format such as Adobe Acrobat, Excel, XML, or Comma-Delimited.</B></FONT></TD></TR>" & vbNewLine)
                                        Exit Do
                                End Select


                            End If
                            If (ReportType.OutputFormat = "Excel" Or ReportType.OutputFormat = "ExcelNoTotal") And ReportType.ExcelRowNum > 65530 Then
                                ReportType.oExcel.oCells(ReportType.ExcelRowNum + 1, 0).PutValue("This report exceeded the maximum number of rows allowed by an Excel sheet.  The remaining rows will not be displayed.")
                                Exit Do
                            End If

                        Loop While oResultSet.Read() = True
                    Else
                        ' Shows the same no-match page and does the same cleanup as the summary
                        ' branch.
                        Response.Clear()
                        Response.Write("<HTML>" & vbNewLine)
                        Response.Write("<HEAD>" & vbNewLine)
                        Response.Write("<LINK REL='stylesheet' HREF='Report-Style.css' TYPE='text/css' media='screen'>" & vbNewLine)
                        Response.Write("<LINK REL='stylesheet' HREF='Menu-Style.css' TYPE='text/css' media='screen'>" & vbNewLine)
                        Response.Write("<SCRIPT LANGUAGE='JavaScript' SRC='MenuFunctions.js'></SCRIPT>" & vbNewLine)
                        Response.Write("</HEAD><BODY>")

                        WriteMainMenu(Request, Response, Session)
                        Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" _
                            & "<TR><TD STYLE='width:10'>&nbsp;</TD></TR><TR><TD CLASS='PageHeader'>GENERATE REPORTS</TD></TR>" & "</TABLE><BR>" & vbNewLine)
                        Response.Write("<SPAN STYLE='font-family: Arial, Sans-Serif; font-size: 9pt; color: #000060;'>")
                        Response.Write("<BR>There were no matching records for the report using the Filter(s) ")
                        For i = 0 To UBound(ReportType.Filter, 1)
                            Response.Write("<B>" & Server.HtmlEncode(ReportType.Filter(i).FilterName) & "</B>")
                            If i < UBound(ReportType.Filter, 1) Then
                                Response.Write(", &nbsp;")
                            End If
                        Next
                        Response.Write(".<BR><BR>")
                        Response.Write("To correct this, change the Filter(s) to have different or fewer constraints or select different Filter(s), and then re-run the Report.<BR><BR>")

                        If ReportType.OutputFormat <> "ViewPrint" Then
                            Response.Write("<BR><BR><INPUT TYPE=BUTTON VALUE='Close Window' onClick=window.close()>" & vbNewLine)
                        End If
                        Response.Write("</SPAN></BODY></HTML>")

                        oResultSet.Close()
                        oResultSet = Nothing
                        oConnection2.Close()
                        oConnection2.Dispose()
                        Select Case ReportType.OutputFormat
                            Case "Excel", "ExcelNoTotal"
                                ReportType.oExcel = New ReportModule.ExcelObjectType
                                Exit Sub
                            Case "XML"
                                ReportType.xw.Close()
                                File.Delete(TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension)
                            Case "CSV", "HTML", "PDF"
                                ReportType.tw.Close()
                                File.Delete(TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension)
                        End Select
                        Exit Sub
                    End If
            End Select


            ' Re-checks the ViewPrint/HTML limit to decide how to finish. A truncated report
            ' closes its table and repeats the limit in a script alert instead of writing totals.
            If (ReportType.OutputFormat = "ViewPrint" Or ReportType.OutputFormat = "HTML") _
                And ReportType.ViewPrintRowNum > Session("MaxViewPrintRows") Then
                Select Case ReportType.OutputFormat
                    Case "ViewPrint"
                        Response.Write("</TABLE>")
                        Response.Write("<BR><BR>" & vbNewLine)
                        Response.Write("<DIV ID='SubmitFormDIV' style='position:absolute; visibility:hidden; left:-999; top:-999'>" & vbNewLine)

                        Response.Write("</DIV>" & vbNewLine)

                        Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbNewLine)

                        Response.Write("alert('The report exceeded " & Format(Session("MaxViewPrintRows"), "#,##0") & " lines, so the remainder of the report will not be displayed in your Browser. If you want to see the entire report, select a different Report Format such as Adobe Acrobat, Excel, XML, or Comma-Delimited.');" & vbNewLine)

                        Response.Write("</SCRIPT>" & vbNewLine)
                        Response.Write("</BODY></HTML>")

                    Case "HTML"
                        ReportType.tw.Write("</TABLE>" & vbNewLine)
                        ReportType.tw.Write("<SCRIPT LANGUAGE=JavaScript>" & vbNewLine)
                        ReportType.tw.Write("alert('The report exceeded " & Format(Session("MaxViewPrintRows"), "#,##0") & " lines, so the remainder of the report will not be displayed in your Browser. If you want to see the entire report, select a different Report Format such as Adobe Acrobat, Excel, XML, or Comma-Delimited.');" & vbNewLine)
                        ReportType.tw.Write("</SCRIPT>" & vbNewLine)
                        ReportType.tw.Write("</BODY></HTML>" & vbNewLine)
                End Select
            Else
                ' Totals are written unless the report was cut off, including when the Excel row
                ' limit was reached.
                If Not ((ReportType.OutputFormat = "Excel" Or ReportType.OutputFormat = "ExcelNoTotal") And ReportType.ExcelRowNum > 65530) Then
                    'Generate the report TOTALS section.
                    WriteReportTotal(ReportType, Response, Session)

                End If
            End If
            ' The data reader and connection are released before the output is finalized.
            oResultSet.Close()
            oConnection2.Close()
            oResultSet = Nothing
            oCommand.Dispose()
            oCommand2.Dispose()
            oConnection2.Dispose()
            ' XML must be ended before it is closed so the document is complete. Excel has no
            ' stream here and is saved next. The text writer is closed so the file is fully
            ' written before PDF conversion reads it.
            Select Case ReportType.OutputFormat
                Case "ViewPrint"
                    'Already written
                Case "XML"
                    ReportType.xw.WriteEndDocument()
                    ReportType.xw.Close()
                Case "Excel", "ExcelNoTotal"
                Case Else
                    ReportType.tw.Close()
            End Select
            Select Case ReportType.OutputFormat
                Case "Excel", "ExcelNoTotal"
                    ' Saves the workbook in Excel 2000 format as TEMP\<GUID>.XLS, matching the
                    ' extension set earlier, then drops all references to it.
                    ReportType.oExcel.oExcel.Save(TempPath & ReportType.OutputFileGUID & ".XLS", Aspose.Excel.FileFormatType.Excel2000)
                    ReportType.oExcel.oCells = Nothing
                    ReportType.oExcel.oStyles = Nothing
                    ReportType.oExcel.oSheet = Nothing
                    ReportType.oExcel.oExcel = Nothing
                Case "PDF"
                    ' Total column width picks the layout: under 800 gives portrait at 8, 800 to
                    ' 1199 gives portrait at 6, 1200 to 1599 gives landscape at 8, and 1600 or
                    ' more gives landscape at 6. Example: widths 300, 450 and 200 sum to 950, so
                    ' portrait at 6. A total of zero or less runs no conversion.
                    If ReportType.TotalWidth > 0 And ReportType.TotalWidth < 800 Then
                        CreatePDFFile(ReportType.OutputFileGUID, "P", 8)
                    End If
                    If ReportType.TotalWidth >= 800 And ReportType.TotalWidth < 1200 Then
                        CreatePDFFile(ReportType.OutputFileGUID, "P", 6)
                    End If
                    If ReportType.TotalWidth >= 1200 And ReportType.TotalWidth < 1600 Then
                        CreatePDFFile(ReportType.OutputFileGUID, "L", 8)
                    End If
                    If ReportType.TotalWidth >= 1600 Then
                        CreatePDFFile(ReportType.OutputFileGUID, "L", 6)
                    End If

            End Select
            ' These session keys are set for the download that doDownload starts through
            ' DownloadReport.aspx: the file path, its extension, the format and the display name.
            ' The completion text and Download button then close the progress page opened earlier.
            If ReportType.OutputFormat <> "ViewPrint" Then
                If ReportType.OutputFormat = "PDF" Then
                    ' PDF downloads point at the converted .PDF, not the .HTM written during
                    ' generation.
                    Session("DownloadFileName") = TempPath & ReportType.OutputFileGUID & ".PDF"
                    Session("OutputFileExtension") = ".PDF"
                Else
                    Session("DownloadFileName") = TempPath & ReportType.OutputFileGUID & ReportType.OutputFileExtension
                    Session("OutputFileExtension") = ReportType.OutputFileExtension
                End If
                Session("OutputFormat") = ReportType.OutputFormat
                Session("OutputFileName") = ReportType.OutputFileName
                Response.Write("&nbsp;Report Generation Complete. &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & vbNewLine)
                Response.Write("&nbsp;<INPUT TYPE=BUTTON STYLE='font-family:Arial,Sans-Serif;font-size:8pt;color:#000060;background-color:#F0F0F0;' VALUE='Download Report' OnClick=doDownload()>" & vbNewLine)
                Response.Write("</SPAN></BODY></HTML>")
            End If
        Catch
            ' Each connection or writer is closed only if it was created before the error.
            If Not oConnection Is Nothing Then oConnection.Close()
            If Not oConnection2 Is Nothing Then oConnection2.Close()
            If Not ReportType.tw Is Nothing Then ReportType.tw.Close()
            If Not ReportType.xw Is Nothing Then ReportType.xw.Close()
            ' ViewPrint has no progress page, so the buffered output is cleared and the error page
            ' renders from the session values. File formats have already sent the progress page,
            ' so the message is appended to it and the page is closed.
            If ReportType.OutputFormat = "ViewPrint" Then
                Session("Err.Number") = Err.Number
                Session("Err.Erl") = Err.Erl
                Session("Err.Description") = Err.Description
                Response.Clear()
                Server.Execute("DisplayError.aspx")
            Else
                Response.Write("&nbsp;An error occurred while generating your Report:<BR><BR>&nbsp;" & Err.Description & vbNewLine)
                Response.Write("</SPAN></BODY></HTML>")
            End If
        End Try
    End Sub

End Class
