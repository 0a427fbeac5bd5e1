''' <summary>
''' Renders a report in one of several output formats and builds the SQL WHERE clause that feeds it.
''' Excel output goes to Aspose.Excel cells, CSV, PDF and HTML go to a TextWriter, XML goes to an
''' XmlTextWriter, and the on-screen "ViewPrint" page is written straight to the HTTP response.
''' Every routine takes one ReportType ByRef, which carries the field definitions, styles, row
''' counters, totals and writers across calls. SetReportStyles must fill the styles before
''' WriteReportHeader reads them. WriteReportHeader resets the counters, WriteReportDetail writes
''' each data row, WriteReportSubTotal writes group rows from totals the caller has filled, and
''' WriteReportTotal closes the output. For drill-down, the page's script posts the clicked row
''' back, GetDrillDownParams turns it into parameters and a clause with @@@ date markers, and
''' MakeWHEREClause swaps those markers for numbered parameter names while filling a DateTime array.
''' </summary>
Module ReportModule

  ''' <summary>
  ''' One column of a data source as GetDrillDownParams uses it: a posted field name must equal
  ''' ColumnName exactly, the column's DataType is copied into the drill-down parameter ("D" makes
  ''' it a bound date marker), and Description is shown in bold in the drill-down filter text.
  ''' </summary>
  Public Structure DataSourceColumnsType

    Dim ColumnName As String
    Dim Description As String
    Dim DataType As Char

  End Structure

  ''' <summary>
  ''' One report column. ReportFields is read in the same order as the data reader's columns,
  ''' because WriteReportDetail fetches each value by the ordinal ColNum rather than by FieldName.
  ''' </summary>
  Public Structure ReportFieldsType

    Dim FieldName As String
    Dim Description As String
    ''' <summary>
    ''' The writers dispatch on "A" (text), "D" (date) and "N" (numeric). In the Excel, XML,
    ''' ViewPrint and HTML/PDF rows, any other code writes no cell or element for that column, while
    ''' the CSV row formats it through the numeric branch.
    ''' </summary>
    Dim DataType As Char
    ''' <summary>
    ''' "Y" makes WriteReportHeader set the Excel column two units wider than Width alone would
    ''' give.
    ''' </summary>
    Dim IsCurrency As Char
    Dim Decimals As Byte
    ''' <summary>
    ''' The Excel header matches only the exact upper-case strings "LEFT", "CENTER" and "RIGHT". The
    ''' HTML outputs paste the value as is into text-align or ALIGN.
    ''' </summary>
    Dim Alignment As String
    ''' <summary>
    ''' Used directly as the HTML cell width, and divided by 7 with integer division as the Excel
    ''' column width.
    ''' </summary>
    Dim Width As Integer
    ''' <summary>
    ''' May contain "&lt;BR&gt;". The Excel header turns it into a line feed, while the HTML outputs
    ''' keep it as markup.
    ''' </summary>
    Dim Heading As String
    ''' <summary>
    ''' One string serves two roles: it is passed to Format for every text output, and it becomes
    ''' the Custom number format of the numeric Excel column style.
    ''' </summary>
    Dim FormatString As String
    Dim OrderBy As Char
    ''' <summary>
    ''' "Y" also makes a blank text value show as "Not Specified" on screen, while a null date in a
    ''' "Y" column shows as a blank cell instead.
    ''' </summary>
    Dim GroupBy As Char     '"N"=No
    ' "Y"=Yes
    Dim Total As Char

  End Structure

  ''' <summary>
  ''' Aspose.Excel handles. oCells is indexed (row, column) from zero, and oStyles.Add returns the
  ''' index used to fetch the newly created Style.
  ''' </summary>
  Public Structure ExcelObjectType

    Dim oExcel As Aspose.Excel.Excel
    Dim oSheet As Aspose.Excel.Worksheet
    Dim oCells As Aspose.Excel.Cells
    Dim oRange As Aspose.Excel.Range
    Dim oStyles As Aspose.Excel.Styles

  End Structure

  ''' <summary>
  ''' Filled by SetReportStyles for the Excel formats. The three ReportGroup arrays hold entries 0
  ''' to 4 indexed by group level, and WriteReportSubTotal uses entry 4 for any deeper level.
  ''' </summary>
  Public Structure ExcelStylesType

    Dim Index As Integer
    Dim ReportTitle As Aspose.Excel.Style
    Dim ReportSubTitle As Aspose.Excel.Style
    Dim ReportDate As Aspose.Excel.Style
    Dim ReportFilter1 As Aspose.Excel.Style
    Dim ReportFilter2 As Aspose.Excel.Style
    Dim ReportHeader_L As Aspose.Excel.Style
    Dim ReportHeader_C As Aspose.Excel.Style
    Dim ReportHeader_R As Aspose.Excel.Style
    Dim ReportGroup() As Aspose.Excel.Style
    Dim ReportGroup_N() As Aspose.Excel.Style
    Dim ReportGroup_C() As Aspose.Excel.Style
    Dim ReportDetail_A As Aspose.Excel.Style
    Dim ReportDetail_AN As Aspose.Excel.Style
    Dim ReportDetail_D As Aspose.Excel.Style
    Dim ReportDetail_N As Aspose.Excel.Style
    Dim ReportDetail_C As Aspose.Excel.Style
    Dim ReportTotal As Aspose.Excel.Style
    Dim ReportTotal_C As Aspose.Excel.Style
    Dim ReportTotal_N As Aspose.Excel.Style

  End Structure

  ''' <summary>
  ''' Fragments set by SetReportStyles and concatenated straight into HTML. Each *Style value goes
  ''' inside an opening tag, as in "&lt;TD" &amp; style &amp; "&gt;", so any non-empty value must
  ''' begin with a space. Each *Font and *FontEnd pair wraps the cell text.
  ''' </summary>
  Public Structure ReportStylesType

    Dim ReportTitleStyle As String
    Dim ReportTitleFont As String
    Dim ReportTitleFontEnd As String
    Dim ReportSubTitleStyle As String
    Dim ReportSubTitleFont As String
    Dim ReportSubTitleFontEnd As String
    Dim ReportDateStyle As String
    Dim ReportDateFont As String
    Dim ReportDateFontEnd As String
    Dim ReportFilterStyle As String
    Dim ReportFilterFont As String
    Dim ReportFilterFontEnd As String
    Dim ReportHeaderStyle As String
    Dim ReportHeaderFont As String
    Dim ReportHeaderFontEnd As String
    Dim ReportDetailStyle As String
    Dim ReportDetailStyle_C As String
    Dim ReportDetailStyle_R As String
    Dim ReportDetailFont As String
    Dim ReportDetailFontEnd As String
    Dim ReportBlankRowStyle As String
    Dim ReportTableStyle As String
    ''' <summary>
    ''' Indexed by group level 0 to 4, with the same cap at 4 as the Excel group styles.
    ''' </summary>
    Dim GroupStyle() As String
    Dim GroupFont() As String
    Dim GroupFontEnd() As String

  End Structure

  ''' <summary>
  ''' All state for one report run. Each routine takes it ByRef, so counters, totals and writers
  ''' carry over from one call to the next.
  ''' </summary>
  Public Structure ReportType

    Dim ReportID As String
    Dim DataSourceID As String
    Dim ReportName As String
    Dim ReportTitle As String
    Dim ReportSubTitle As String
    Dim LastSavedDate As Date           'Last Modified Date
    Dim ReportDate As String            'The current date.
    ''' <summary>
    ''' The code itself dispatches on "Excel", "ExcelNoTotal", "CSV", "XML", "ViewPrint", "PDF" and
    ''' "HTML". ViewPrint writes to Response; the others write to oExcel, tw or xw.
    ''' </summary>
    Dim OutputFormat As String         'HTML, PDF, Excel
    ''' <summary>
    ''' When True, the menu is not written, the drill-down form posts OpenInNewWindow=true, and the
    ''' progress box is placed 20 pixels from the top instead of 90.
    ''' </summary>
    Dim OpenInNewWindow As Boolean
    Dim OutputFileName As String        'This is an output file name, that always matches the report name,
    'whereas the report name can contain any characters
    'This is used in the dynamic names of the PDF and Excel Files generated.
    Dim OutputFileExtension As String   'PDF, XLS, etc.
    Dim OutputFileGUID As String        'Used in the dynamic generation of the file names.

    ''' <summary>
    ''' "D" adds the record count to the grand total and widens columns whose names start with
    ''' "Accessorial". "S" puts the drill-down link on column NumGroups.
    ''' </summary>
    Dim DetailSummaryFlag As Char
    ''' <summary>
    ''' Becomes the CSS width of the ViewPrint and HTML report table, so it must be set before
    ''' SetReportStyles runs.
    ''' </summary>
    Dim TotalWidth As Integer           'This is the total output report width

    ''' <summary>
    ''' Loops run from 0 to UBound, and the header reads Filter(0).FilterDescription directly, so
    ''' the ViewPrint and PDF/HTML headers need at least one element.
    ''' </summary>
    Dim Filter() As FilterModule.FilterType
    ''' <summary>
    ''' A DrillDownToID of "NA" switches off both the drill-down script and the detail links.
    ''' </summary>
    Dim DrillDown As GlobalModule.DrillDownType

    Dim ReportStyles As ReportStylesType     'These styles are used for ViewPrint and HTML File Output
    Dim ExcelStyles As ExcelStylesType
    ''' <summary>
    ''' Sized to NumReportFields by SetReportStyles. Only "N" columns get a style, and
    ''' WriteReportDetail reads an entry only for those columns.
    ''' </summary>
    Dim ExcelDetailColumnStyles() As Aspose.Excel.Style


    ''' <summary>
    ''' The number of ReportFields entries in use. Every column loop runs from 0 (or 1) to
    ''' NumReportFields - 1.
    ''' </summary>
    Dim NumReportFields As Integer

    Dim ReportFields() As ReportFieldsType
    Dim oExcel As ExcelObjectType

    ''' <summary>
    ''' Set at the end of the header, detail and subtotal writers in every format, including those
    ''' that write nothing. WriteReportTotal leaves it unchanged.
    ''' </summary>
    Dim LastRowType As Char '"H"=Header Row, "D"=Detail Row, "S"="SubTotal Row
    ''' <summary>
    ''' The group value shown before " Total:" on the subtotal row for level GroupNum. The caller
    ''' fills it; these routines only read it.
    ''' </summary>
    Dim LastValue() As String   'LastValue(GroupNum)

    ''' <summary>
    ''' The level whose subtotal row WriteReportSubTotal writes. It is also the number of blank
    ''' leading columns on that row and the column that holds the label.
    ''' </summary>
    Dim GroupNum As Integer
    Dim GroupNum2 As Integer
    ''' <summary>
    ''' The number of group-by columns. In summary mode column NumGroups carries the drill-down
    ''' link, and the generated script reads cells 0 through NumGroups of the clicked row.
    ''' </summary>
    Dim NumGroups As Integer
    Dim GroupByCurrentValue() As String  'GroupByCurrentValue(NumGroups)
    Dim GroupByLastValue() As String
    ''' <summary>
    ''' Totals(ColNum) holds the grand totals and SubTotals(level, ColNum) the group subtotals. The
    ''' writers here only read them and never add to or clear them.
    ''' </summary>
    Dim Totals() As Double
    Dim SubTotals(,) As Double
    ''' <summary>
    ''' The zero-based index, within the table whose ID is ReportTable, of the next row to be
    ''' written. It is passed to dd(rowNum) so the script can read that row, so every row written
    ''' after the heading must advance it by one.
    ''' </summary>
    Dim ViewPrintRowNum As Integer
    ''' <summary>
    ''' Counted by WriteReportDetail in every format and reset to zero by WriteReportHeader. In
    ''' detail mode it is shown as the grand total's record count.
    ''' </summary>
    Dim NumDetailRows As Integer
    ''' <summary>
    ''' The next Excel row to write. The header leaves it at 7, each detail row adds 1, and each
    ''' subtotal row adds 2.
    ''' </summary>
    Dim ExcelRowNum As Integer

    ''' <summary>
    ''' tw receives CSV, PDF and HTML output and xw receives XML. Both are supplied by the caller
    ''' and are neither opened nor closed in these routines.
    ''' </summary>
    Dim tw As System.IO.TextWriter
    Dim xw As System.Xml.XmlTextWriter

  End Structure

  ''' <summary>
  ''' Writes the title, subtitle, date, applied filters and column headings for the chosen format,
  ''' then resets LastRowType and NumDetailRows. It reads the styles, so it must follow
  ''' SetReportStyles and come before any detail row.
  ''' </summary>
  Public Sub WriteReportHeader(ByRef Report As ReportType, ByRef Request As System.Web.HttpRequest, ByRef Response As System.Web.HttpResponse, ByRef Session As System.Web.SessionState.HttpSessionState)


    Dim Filters As String
    Dim FilterDescriptions As String

    Dim ColNum As Integer
    Dim ddParamNum As Integer
    Dim FilterNum As Object
    Dim I As Integer
    Dim dsr As System.IO.TextReader


    Select Case Report.OutputFormat

      ' Excel layout: row 0 holds the title, row 1 the subtitle and date, row 3 the filter names,
      ' row 4 the filter descriptions and row 6 the headings. Rows 2 and 5 stay empty.
      Case "Excel", "ExcelNoTotal"

        'Print the Report Title and SubTitle to the Excel file
        If ApplicationWatermark = "" Then
          Report.oExcel.oCells(0, 0).PutValue(Report.ReportTitle)
        Else
          Report.oExcel.oCells(0, 0).PutValue(ApplicationWatermark + " - " + Report.ReportTitle)
        End If
        Report.oExcel.oCells(0, 0).Style = Report.ExcelStyles.ReportTitle

        Report.oExcel.oCells(1, 0).PutValue(Report.ReportSubTitle)
        Report.oExcel.oCells(1, 0).Style = Report.ExcelStyles.ReportSubTitle

        ' Puts the date in the last report column of row 1, at the right edge of the table. For a
        ' single-field report that column is 0, the subtitle's own cell.
        Report.oExcel.oCells(1, Report.NumReportFields - 1).PutValue(Report.ReportDate)
        Report.oExcel.oCells(1, Report.NumReportFields - 1).Style = Report.ExcelStyles.ReportDate


        Filters = ""
        FilterDescriptions = ""
        ' Builds both strings in one pass, adding " and " after every filter but the last. Filters
        ' named A and B give "'A' and 'B'". An empty Filter array leaves both strings empty.
        For FilterNum = 0 To UBound(Report.Filter)
          'Filter Names
          Filters = Filters & "'" & Report.Filter(FilterNum).FilterName & "'"
          FilterDescriptions = FilterDescriptions & Report.Filter(FilterNum).FilterDescriptionTextOnly

          If FilterNum < UBound(Report.Filter) Then
            Filters = Filters & " and "
            FilterDescriptions = FilterDescriptions & " and "
          End If

        Next
        Report.oExcel.oCells(3, 0).PutValue("Filter(s) Applied:  " & Filters)
        Report.oExcel.oCells(3, 0).Style = Report.ExcelStyles.ReportFilter1
        Report.oExcel.oCells(4, 0).PutValue(FilterDescriptions)
        Report.oExcel.oCells(4, 0).Style = Report.ExcelStyles.ReportFilter2


        ' Each heading cell is styled by the field's Alignment. A value other than the three
        ' matched strings leaves the cell with the default style.
        For ColNum = 0 To Report.NumReportFields - 1

          Select Case Report.ReportFields(ColNum).Alignment
            Case "LEFT" : Report.oExcel.oCells(6, ColNum).Style = Report.ExcelStyles.ReportHeader_L
            Case "CENTER" : Report.oExcel.oCells(6, ColNum).Style = Report.ExcelStyles.ReportHeader_C
            Case "RIGHT" : Report.oExcel.oCells(6, ColNum).Style = Report.ExcelStyles.ReportHeader_R
          End Select

          Report.oExcel.oCells(6, ColNum).PutValue(Replace(Report.ReportFields(ColNum).Heading, "<BR>", vbLf))

          If Report.ReportFields(ColNum).IsCurrency = "Y" Then
            ' Example: a Width of 100 gives a column width of 100 \ 7 = 14, or 16 for a currency
            ' field.
            Report.oExcel.oCells.SetColumnWidth(ColNum, (Report.ReportFields(ColNum).Width \ 7) + 2)
          Else
            Report.oExcel.oCells.SetColumnWidth(ColNum, Report.ReportFields(ColNum).Width \ 7)
          End If

        Next
        ' The taller heading row leaves room for headings split by "<BR>", since the header styles
        ' wrap text.
        Report.oExcel.oCells.SetRowHeight(6, 23)
        ' Detail rows start just below the headings. WriteReportDetail writes at ExcelRowNum and
        ' then advances it.
        Report.ExcelRowNum = 7

      ' CSV begins with an optional watermark line, then a header of raw field names joined by
      ' commas without quotes, in the same column order the detail rows use.
      Case "CSV"

        If Not ApplicationWatermark = "" Then
          'Watermark
          Report.tw.Write(ApplicationWatermark & vbCrLf)
        End If

        'Header Row
        Report.tw.Write(Report.ReportFields(0).FieldName)
        For ColNum = 1 To Report.NumReportFields - 1
          Report.tw.Write("," & Report.ReportFields(ColNum).FieldName)
        Next
        Report.tw.Write(vbCrLf)

      ' Opens the root "document" element. It is closed only by the XML branch of
      ' WriteReportTotal, so that call is needed to finish the document.
      Case "XML"

        'Start the Document tree root
        If Not ApplicationWatermark = "" Then
          'Watermark
          Report.xw.WriteComment(ApplicationWatermark)
        End If
        Report.xw.WriteStartElement("document")


      ' Writes a complete HTML page to Response: the head with stylesheets and scripts, an
      ' optional drill-down script, the title table, and an opening report table that stays open
      ' for the detail rows.
      Case "ViewPrint"

        'Write the HTML Code Header
        Response.Write("<HTML>" & vbCrLf)
        Response.Write("<HEAD>" & vbCrLf)
        Response.Write("<TITLE>" & Report.ReportTitle & " - " & Report.ReportSubTitle & "</TITLE>" & vbCrLf)
        Response.Write("<LINK rel='stylesheet' href='Report-Style.css' type='text/css' media='screen'>" & vbCrLf)
        Response.Write("<LINK rel='stylesheet' href='Report-Style-Print.css' type='text/css' media='print'>" & vbCrLf)
        Response.Write("<LINK REL='stylesheet' HREF='Menu-Style.css' TYPE='text/css' media='screen'>" & vbCrLf)
        Response.Write("<SCRIPT LANGUAGE='JavaScript' SRC='MenuFunctions.js'></SCRIPT>" & vbCrLf)
        Response.Write("<SCRIPT LANGUAGE='JavaScript' SRC='PrintFunctions.js'></SCRIPT>" & vbCrLf)
        Response.Write("<SCRIPT LANGUAGE='JavaScript' SRC='DrillDownFunctions.js'></SCRIPT>" & vbCrLf)


        ' The script defines dd(rowNum), which the links written by WriteReportDetail call, so
        ' both are emitted under the same DrillDownToID test.
        If Not Report.DrillDown.DrillDownToID = "NA" Then
          'Drill down has been enabled for this report
          Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbCrLf)
          '         All the required arrays will be passed to the DrillDown Module 
          '         function using a form post.

          'Filter IDs used in this report
          Response.Write("var filterID = '")
          ' A comma-separated list of the report's FilterIDs, with no trailing comma.
          For FilterNum = 0 To UBound(Report.Filter)
            Response.Write(Report.Filter(FilterNum).FilterID)
            If FilterNum < UBound(Report.Filter) Then Response.Write(",")
          Next
          Response.Write("';" & vbCrLf)

          'The Number of Grouped-By Fields
          Response.Write("var numReportGroups = " & Report.NumGroups & ";" & vbCrLf)

          'The number of fields in the report
          Response.Write("var numReportFields = " & Report.NumReportFields & ";" & vbCrLf)

          'Report Field Names Array
          Response.Write("var fieldNames = new Array();" & vbCrLf)
          ' fieldNames[i] names report column i. The script's loop pairs the name at index
          ' groupNum with the cell at that same column.
          For I = 0 To Report.NumReportFields - 1
            Response.Write("fieldNames[" & I & "] = '" & Report.ReportFields(I).FieldName & "';" & vbCrLf)
          Next

          'The dd(rowNum) function creates a form and posts to the GenerateReport.aspx page.
          Response.Write("function dd(rowNum)" & vbCrLf)
          Response.Write("{" & vbCrLf)
          Response.Write("var groupNum;" & vbCrLf)
          Response.Write("var ddParamNum;" & vbCrLf)


          Response.Write("var ddFieldNames = new Array();" & vbCrLf)
          Response.Write("var ddOperators = new Array();" & vbCrLf)
          Response.Write("var ddValues = new Array();" & vbCrLf)

          ' Copies the current drill-down parameters into the script, so the next report keeps the
          ' restrictions of earlier levels as well as adding the clicked row's values.
          For ddParamNum = 0 To Report.DrillDown.DrillDownParamsCount - 1
            Response.Write("ddFieldNames[" & ddParamNum & "] = " & Chr(34) & Report.DrillDown.DrillDownParams(ddParamNum).FieldName & Chr(34) & ";" & vbCrLf)
            Response.Write("ddOperators[" & ddParamNum & "] = " & Chr(34) & Report.DrillDown.DrillDownParams(ddParamNum).Operator & Chr(34) & ";" & vbCrLf)
            Response.Write("ddValues[" & ddParamNum & "] = " & Chr(34) & MakeJSText(Report.DrillDown.DrillDownParams(ddParamNum).Values) & Chr(34) & ";" & vbCrLf)
          Next


          Response.Write("var sHTML;" & vbCrLf)
          ' getElementById finds the detail table because SetReportStyles gives it ID=ReportTable.
          ' The title table above carries only the ReportTable class.
          Response.Write("var oReportTable = document.getElementById('ReportTable');" & vbCrLf)

          Response.Write("var sHTML;" & vbCrLf)
          Response.Write("    sHTML = " & Chr(34) & "<FORM ID=ddForm NAME=ddForm METHOD=POST ACTION='GenerateReport.aspx'>" & Chr(34) & ";" & vbCrLf)
          ' The hidden ReportID field names the report to open, which is the drill-down target
          ' rather than the current report.
          Response.Write("    sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ReportID VALUE='" & Report.DrillDown.DrillDownToID & "'>" & Chr(34) & ";" & vbCrLf)

          If Report.OpenInNewWindow = True Then
            Response.Write("sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=OpenInNewWindow VALUE='true'>" & Chr(34) & ";" & vbCrLf)
          End If

          ' Repeats the FilterID list in the form, so the drill-down report runs under the same
          ' filters.
          Response.Write("sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=FilterID VALUE='")
          For FilterNum = 0 To UBound(Report.Filter)
            Response.Write(Report.Filter(FilterNum).FilterID)
            If FilterNum < UBound(Report.Filter) Then Response.Write(",")
          Next
          Response.Write("'>" & Chr(34) & ";" & vbCrLf)


          ' The carried-over parameters are written first, keeping their original indices 0 to
          ' length-1.
          Response.Write("    ddParamNum=0;" & vbCrLf)
          'Write out the Drill-Down Report Filter Params
          Response.Write("    if (ddFieldNames.length > 0)" & vbCrLf)
          Response.Write("      for (ddParamNum=0;ddParamNum<ddFieldNames.length;ddParamNum++)" & vbCrLf)
          Response.Write("        {" & vbCrLf)
          Response.Write("          sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddFieldNames" & Chr(34) & " + ddParamNum + " & Chr(34) & " VALUE='" & Chr(34) & " + ddFieldNames[ddParamNum] + " & Chr(34) & "'>" & Chr(34) & ";" & vbCrLf)
          Response.Write("          sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddOperators" & Chr(34) & " + ddParamNum + " & Chr(34) & " VALUE='" & Chr(34) & " + ddOperators[ddParamNum] + " & Chr(34) & "'>" & Chr(34) & ";" & vbCrLf)
          Response.Write("          sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddValues" & Chr(34) & " + ddParamNum + " & Chr(34) & " VALUE='" & Chr(34) & " + escapeAttribute(ddValues[ddParamNum]) + " & Chr(34) & "'>" & Chr(34) & ";" & vbCrLf)
          Response.Write("        }" & vbCrLf)

          '       All these array params get written out as newly numbered entries 
          '       after the Drill-Down params.
          Response.Write("ddParamNum = ddFieldNames.length-1;" & vbCrLf)

          ' The loop runs up to and including numReportGroups, covering every group column plus
          ' column NumGroups that holds the clicked link. With two carried-over parameters and
          ' NumGroups 1, the new entries get indices 2 and 3, and the increment after the loop
          ' makes ddNumParams 4.
          Response.Write("for (groupNum=0; groupNum<=numReportGroups; groupNum++)" & vbCrLf)
          Response.Write("{" & vbCrLf)
          Response.Write("   ddParamNum++" & vbCrLf)
          Response.Write("   ddFieldNames[ddParamNum] = fieldNames[groupNum];" & vbCrLf)
          Response.Write("   ddOperators[ddParamNum] = '=';" & vbCrLf)
          ' Reads the cell's text. An empty cell gives ''. A first child with no children is a
          ' text node and gives its value. Otherwise the first child is the drill-down link and
          ' its text is used. "Not Specified" read here is turned back into an empty value by
          ' GetDrillDownParams.
          Response.Write("   if (oReportTable.rows[rowNum].cells[groupNum].innerHTML == '')" & vbCrLf)
          Response.Write("      ddValues[ddParamNum] = ''" & vbCrLf)
          Response.Write("   else" & vbCrLf)
          Response.Write("      if(oReportTable.rows[rowNum].cells[groupNum].firstChild.childNodes.length == 0)" & vbCrLf)
          Response.Write("         ddValues[ddParamNum] = oReportTable.rows[rowNum].cells[groupNum].firstChild.nodeValue;" & vbCrLf)
          Response.Write("      else" & vbCrLf)
          Response.Write("         ddValues[ddParamNum] =  oReportTable.rows[rowNum].cells[groupNum].firstChild.firstChild.nodeValue;" & vbCrLf)
          Response.Write("   sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddFieldNames" & Chr(34) & " + ddParamNum + " & Chr(34) & " VALUE='" & Chr(34) & " + ddFieldNames[ddParamNum] + " & Chr(34) & "'>" & Chr(34) & ";" & vbCrLf)
          Response.Write("   sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddOperators" & Chr(34) & " + ddParamNum + " & Chr(34) & " VALUE='" & Chr(34) & " + ddOperators[ddParamNum] + " & Chr(34) & "'>" & Chr(34) & ";" & vbCrLf)
          Response.Write("   sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddValues" & Chr(34) & " + ddParamNum + " & Chr(34) & " VALUE='" & Chr(34) & " + escapeAttribute(ddValues[ddParamNum]) + " & Chr(34) & "'>" & Chr(34) & ";" & vbCrLf)
          Response.Write("}" & vbCrLf)

          Response.Write("ddParamNum++" & vbCrLf)
          ' ddNumParams tells GetDrillDownParams how many numbered
          ' ddFieldNames/ddOperators/ddValues triples to read.
          Response.Write("sHTML += " & Chr(34) & "<INPUT TYPE=HIDDEN NAME=ddNumParams VALUE=" & Chr(34) & " + ddParamNum + " & Chr(34) & ">" & Chr(34) & ";" & vbCrLf)

          Response.Write("sHTML += " & Chr(34) & "</FORM>" & Chr(34) & ";" & vbCrLf)

          ' SubmitFormDIV and StatusDIV are written by WriteReportTotal, so dd() can place its
          ' form and progress box only after the grand total has been written.
          Response.Write("document.getElementById('SubmitFormDIV').innerHTML = sHTML;" & vbCrLf)

          ' Shows the progress box and then submits the generated form, which posts to
          ' GenerateReport.aspx.
          Response.Write("var leftPos = 570;" & vbCrLf)
          If Report.OpenInNewWindow = True Then
            Response.Write("var topPos = 20;" & vbCrLf)
          Else
            Response.Write("var topPos = 90;" & vbCrLf)
          End If
          Response.Write("document.getElementById('StatusDIV').innerHTML = '<B>Generating Drill-Down...</B><BR><IMG ID=ProgressIMG SRC=ProgressBar.gif BORDER=0>';" & vbCrLf)
          Response.Write("moveDiv('StatusDIV',leftPos,topPos);" & vbCrLf)
          Response.Write("document.getElementById('StatusDIV').style.visibility='visible';" & vbCrLf)

          Response.Write("document.getElementById('ddForm').submit();" & vbCrLf)
          Response.Write("}" & vbCrLf)
          Response.Write("</SCRIPT>" & vbCrLf)
        End If

        Response.Write("</HEAD>" & vbCrLf)
        Response.Write("<BODY>" & vbCrLf)

        'Write the main menu
        If Report.OpenInNewWindow = False Then
          ' The main menu is written only when the report is not opened in a new window.
          Call WriteMainMenu(Request, Response, Session)
        End If


        ' The title table has a fixed width of 900. Its first blank row sets the two columns to
        ' 800 and 100: the left column for titles and filters, the right for the date and print
        ' button.
        Response.Write("<TABLE CLASS=ReportTable STYLE='width:900'>" & vbCrLf)
        Response.Write("<TR><TD STYLE='width:800'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD><TD STYLE='width:100'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)

        Response.Write("<TR>" & vbCrLf)

        If ApplicationWatermark = "" Then
          Response.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportTitleStyle & ">" & Report.ReportTitle & "</TD>")
        Else
          Response.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportTitleStyle & ">" & ApplicationWatermark & " - " & Report.ReportTitle & "</TD>")
        End If

        Response.Write("</TR>" & vbCrLf)

        Response.Write("<TR>" & vbCrLf)
        Response.Write("<TD" & Report.ReportStyles.ReportSubTitleStyle & ">" & Report.ReportSubTitle & "</TD>")
        Response.Write("<TD" & Report.ReportStyles.ReportDateStyle & " ALIGN=RIGHT>" & Report.ReportDate & "</TD>")
        Response.Write("</TR>" & vbCrLf)

        Response.Write("<TR>" & vbCrLf)

        ' Filter names are HTML-encoded, wrapped in single quotes and joined by " and ".
        Response.Write("<TD" & Report.ReportStyles.ReportFilterStyle & "><BR><B>Filter(s) Applied:</B> &nbsp;")


        For FilterNum = 0 To UBound(Report.Filter)
          Response.Write("'" & System.Web.HttpUtility.HtmlEncode(Report.Filter(FilterNum).FilterName) & "'")

          If FilterNum < UBound(Report.Filter) Then
            Response.Write(" and ")
          End If
        Next
        Response.Write("</B></TD>")
        Response.Write("<TD" & Report.ReportStyles.ReportDateStyle & " ALIGN=RIGHT>")
        Response.Write("<A TITLE='Click to Print the Report' HREF=JavaScript:printReport()><IMG ID=PrintButton SRC='PrintButton.gif' BORDER=0></A>")
        Response.Write("</TD>")
        Response.Write("</TR>" & vbCrLf)

        Response.Write("<TR>" & vbCrLf)
        Response.Write("<TD" & Report.ReportStyles.ReportFilterStyle & ">")
        ' Descriptions are written only when the first filter's description is non-blank. They are
        ' written as markup, whereas Excel uses FilterDescriptionTextOnly.
        If Trim(Report.Filter(0).FilterDescription) <> "" Then
          For FilterNum = 0 To UBound(Report.Filter)
            Response.Write(Report.Filter(FilterNum).FilterDescription)

            If FilterNum < UBound(Report.Filter) Then
              Response.Write(" and ")
            End If
          Next
        End If

        ' The drill-down description follows after two breaks when filter descriptions were
        ' written, or after one break when they were not.
        If Report.DrillDown.DrillDownParamsCount > 0 Then
          If Trim(Report.Filter(0).FilterDescription) <> "" Then
            Response.Write("<BR><BR>" & Report.DrillDown.DrillDownFilterDescription)
          Else
            Response.Write("<BR>" & Report.DrillDown.DrillDownFilterDescription)
          End If
        End If
        Response.Write("</TD>")
        Response.Write("<TD CLASS=BL>&nbsp;</TD>")
        Response.Write("</TR>" & vbCrLf)
        Response.Write("<TR><TD COLSPAN=2" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
        Response.Write("</TABLE>" & vbCrLf)


        ' Opens the detail table that WriteReportTotal closes. Its rows are the ones
        ' ViewPrintRowNum counts.
        Response.Write("<TABLE" & Report.ReportStyles.ReportTableStyle & ">" & vbCrLf)

        ' Row 0 of the detail table is a blank row whose cell widths set the column widths.
        Response.Write("<TR>" & vbCrLf)
        For ColNum = 0 To Report.NumReportFields - 1
          ' In detail mode an "Accessorial..." column is 50 wider: a Width of 80 becomes 130.
          If Report.DetailSummaryFlag = "D" And Left(Report.ReportFields(ColNum).FieldName, 11) = "Accessorial" Then
            Response.Write("<TD STYLE='width:" & CStr(Report.ReportFields(ColNum).Width + 50) & "'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD>" & vbCrLf)
          Else
            Response.Write("<TD STYLE='width:" & CStr(Report.ReportFields(ColNum).Width) & "'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD>" & vbCrLf)
          End If
        Next
        Response.Write("</TR>" & vbCrLf)

        '       Write the HTML Code Column Heading row

        Response.Write("<TR ID=ColumnHeaderRow>" & vbCrLf)

        ' Row 1 holds the headings. Together with the width row, this is why ViewPrintRowNum
        ' starts at 2.
        For ColNum = 0 To Report.NumReportFields - 1
          Response.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.ReportHeaderStyle & "><B>" & Report.ReportFields(ColNum).Heading & "</B></TD>" & vbCrLf)
        Next
        Response.Write("</TR>" & vbCrLf)

        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = 2 'Skipping the blank and column header rows.


      ' PDF puts the title, filters and headings in the report table itself, using attributes and
      ' FONT tags. HTML mirrors the ViewPrint layout, without scripts, menu or print button.
      Case "PDF", "HTML"

        Report.tw.Write("<HTML>" & vbCrLf)

        If Report.OutputFormat = "HTML" Then
          'Start the HTML Header
          Report.tw.Write("<HEAD>" & vbCrLf)

          'HTML Stylesheet
          Report.tw.Write("<STYLE TYPE='text/css'>" & vbCrLf)
          ' Reads Report-Style.css from the folder in Session("AppPhysicalPath") and copies it
          ' into a STYLE block, so the written file carries its own styles instead of linking to
          ' them.
          dsr = System.IO.File.OpenText(Session("AppPhysicalPath") & "Report-Style.css")
          Report.tw.Write(dsr.ReadToEnd)
          dsr.Close()
          Report.tw.Write("</STYLE>" & vbCrLf)

          Report.tw.Write("</HEAD>" & vbCrLf)
        End If

        Report.tw.Write("<BODY>" & vbCrLf)

        If Report.OutputFormat = "PDF" Then
          ' In PDF the title row spans all report columns.
          Report.tw.Write("<TABLE" & Report.ReportStyles.ReportTableStyle & ">" & vbCrLf)

          Report.tw.Write("<TR>" & vbCrLf)
          If ApplicationWatermark = "" Then
            Report.tw.Write("<TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportTitleStyle & ">" & Report.ReportStyles.ReportTitleFont & Report.ReportTitle & Report.ReportStyles.ReportTitleFontEnd & "</TD>")
          Else
            Report.tw.Write("<TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportTitleStyle & ">" & Report.ReportStyles.ReportTitleFont & ApplicationWatermark & " - " & Report.ReportTitle & Report.ReportStyles.ReportTitleFontEnd & "</TD>")
          End If
          Report.tw.Write("</TR>" & vbCrLf)

          Report.tw.Write("<TR>" & vbCrLf)
          ' The subtitle spans all but the last two columns and the date spans the last two. With
          ' 6 fields, that is 4 and 2.
          Report.tw.Write("<TD COLSPAN=" & Report.NumReportFields - 2 & Report.ReportStyles.ReportSubTitleStyle & ">" & Report.ReportStyles.ReportSubTitleFont & Report.ReportSubTitle & Report.ReportStyles.ReportSubTitleFontEnd & "</TD>")
          Report.tw.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportDateStyle & " ALIGN=RIGHT>" & Report.ReportStyles.ReportDateFont & Report.ReportDate & Report.ReportStyles.ReportDateFontEnd & "</TD>")
          Report.tw.Write("</TR>" & vbCrLf)
          Report.tw.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)


        Else
          Report.tw.Write("<TABLE CLASS=ReportTable STYLE='width:900'>" & vbCrLf)
          Report.tw.Write("<TR><TD STYLE='width:800'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD><TD STYLE='width:100'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)

          Report.tw.Write("<TR>" & vbCrLf)
          If ApplicationWatermark = "" Then
            Report.tw.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportTitleStyle & ">" & Report.ReportTitle & "</TD>")
          Else
            Report.tw.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportTitleStyle & ">" & ApplicationWatermark & " - " & Report.ReportTitle & "</TD>")
          End If
          Report.tw.Write("</TR>" & vbCrLf)

          Report.tw.Write("<TR>" & vbCrLf)
          Report.tw.Write("<TD" & Report.ReportStyles.ReportSubTitleStyle & ">" & Report.ReportSubTitle & "</TD>")
          Report.tw.Write("<TD" & Report.ReportStyles.ReportDateStyle & " ALIGN=RIGHT>" & Report.ReportDate & "</TD>")
          Report.tw.Write("</TR>" & vbCrLf)
        End If

        If Report.OutputFormat = "PDF" Then
          Report.tw.Write("<TR>" & vbCrLf)
          ' In PDF the filter names are joined with ", ", unlike the " and " of the ViewPrint
          ' header.
          Report.tw.Write("<TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportFilterStyle & ">" & Report.ReportStyles.ReportFilterFont & "<B>Filter(s) Applied:</B> &nbsp;")


          For FilterNum = 0 To UBound(Report.Filter)
            Report.tw.Write("'" & System.Web.HttpUtility.HtmlEncode(Report.Filter(FilterNum).FilterName) & "'")
            If FilterNum < UBound(Report.Filter) Then
              Report.tw.Write(", ")
            End If
          Next

          ' Two breaks separate the names from non-empty descriptions; otherwise one. The
          ' descriptions themselves are joined with " and ".
          If Trim(Report.Filter(0).FilterDescription) <> "" Then
            Report.tw.Write("</B><BR><BR>")
          Else
            Report.tw.Write("</B><BR>")
          End If

          For FilterNum = 0 To UBound(Report.Filter)
            Report.tw.Write(Report.Filter(FilterNum).FilterDescription)
            If FilterNum < UBound(Report.Filter) Then
              Report.tw.Write(" and ")
            End If
          Next

          Report.tw.Write(Report.ReportStyles.ReportFilterFontEnd & "</TD>")
          Report.tw.Write("</TR>" & vbCrLf)
          Report.tw.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
          Report.tw.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
          ' The PDF heading row sits in the same table as the title, with no blank width row, so
          ' ViewPrintRowNum is left unchanged for PDF.
          Report.tw.Write("<TR>" & vbCrLf)

          For ColNum = 0 To Report.NumReportFields - 1

            If Report.DetailSummaryFlag = "D" And Left(Report.ReportFields(ColNum).FieldName, 11) = "Accessorial" Then
              Report.tw.Write("<TD WIDTH=" & Report.ReportFields(ColNum).Width + 50 & " ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "<B>" & Report.ReportFields(ColNum).Heading & Report.ReportStyles.ReportHeaderFontEnd & "</B></TD>" & vbCrLf)
            Else
              Report.tw.Write("<TD WIDTH=" & Report.ReportFields(ColNum).Width & " ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "<B>" & Report.ReportFields(ColNum).Heading & Report.ReportStyles.ReportHeaderFontEnd & "</B></TD>" & vbCrLf)
            End If

          Next

          Report.tw.Write("</TR>" & vbCrLf)

        Else
          ' HTML filter names are joined with ", ".
          Report.tw.Write("<TR>" & vbCrLf)
          Report.tw.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportFilterStyle & "><BR><B>Filter(s) Applied:</B> &nbsp;")
          For FilterNum = 0 To UBound(Report.Filter)
            Report.tw.Write("'" & System.Web.HttpUtility.HtmlEncode(Report.Filter(FilterNum).FilterName) & "'")
            If FilterNum < UBound(Report.Filter) Then
              Report.tw.Write(", ")
            End If
          Next
          Report.tw.Write("</B></TD>")
          Report.tw.Write("</TR>" & vbCrLf)

          Report.tw.Write("<TR>" & vbCrLf)
          Report.tw.Write("<TD COLSPAN=2" & Report.ReportStyles.ReportFilterStyle & ">")
          ' HTML descriptions are written back to back, with no separator between filters.
          For FilterNum = 0 To UBound(Report.Filter)
            Report.tw.Write(Report.Filter(FilterNum).FilterDescription)
          Next
          Report.tw.Write("</TD>")
          Report.tw.Write("</TR>" & vbCrLf)

          Report.tw.Write("<TR><TD COLSPAN=2" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
          Report.tw.Write("</TABLE>" & vbCrLf)

          ' From here the HTML output repeats the ViewPrint structure: a width row at index 0 and
          ' a heading row at index 1.
          Report.tw.Write("<TABLE" & Report.ReportStyles.ReportTableStyle & ">" & vbCrLf)

          Report.tw.Write("<TR>" & vbCrLf)
          For ColNum = 0 To Report.NumReportFields - 1
            If Report.DetailSummaryFlag = "D" And Left(Report.ReportFields(ColNum).FieldName, 11) = "Accessorial" Then
              Report.tw.Write("<TD STYLE='width:" & CStr(Report.ReportFields(ColNum).Width + 50) & "'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD>" & vbCrLf)
            Else
              Report.tw.Write("<TD STYLE='width:" & CStr(Report.ReportFields(ColNum).Width) & "'" & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD>" & vbCrLf)
            End If
          Next
          Report.tw.Write("</TR>" & vbCrLf)


          Report.tw.Write("<TR ID=ColumnHeaderRow>" & vbCrLf)
          For ColNum = 0 To Report.NumReportFields - 1
            Report.tw.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.ReportHeaderStyle & "><B>" & Report.ReportFields(ColNum).Heading & "</B></TD>" & vbCrLf)
          Next
          Report.tw.Write("</TR>" & vbCrLf)

          'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
          Report.ViewPrintRowNum = 2 'Skipping the blank and column header rows.

        End If

    End Select

    ' Runs for every format, so each report starts with a zero record count.
    Report.LastRowType = "H"
    Report.NumDetailRows = 0
  End Sub
  ''' <summary>
  ''' Writes one row from the reader's current record. Values are read by ordinal, so the query must
  ''' return columns in ReportFields order. The caller advances the reader and calls this once per
  ''' record.
  ''' </summary>
  Public Sub WriteReportDetail(ByRef MyDataReader As IDataReader, ByRef Report As ReportType, ByRef Response As System.Web.HttpResponse, ByRef Session As System.Web.SessionState.HttpSessionState)
    Dim ColNum As Integer
    Dim s As String


    Select Case Report.OutputFormat
      Case "Excel", "ExcelNoTotal"

        ' Text and dates go into Excel as strings, with dates already formatted by FormatString.
        ' Numbers go in as raw values so the column style can format them.
        For ColNum = 0 To Report.NumReportFields - 1
          Select Case Report.ReportFields(ColNum).DataType
            Case "A"
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportDetail_A

              If IsDBNull(MyDataReader(ColNum)) Then
                s = ""
              Else
                s = CStr(MyDataReader(ColNum))
              End If
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).PutValue(s)

            Case "D"
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportDetail_D

              If IsDBNull(MyDataReader(ColNum)) Then
                s = ""
              Else
                s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
              End If
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).PutValue(s)

            Case "N"
              ' The per-column style carries FormatString as its Custom format. A null becomes the
              ' number 0.
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelDetailColumnStyles(ColNum)
              If IsDBNull(MyDataReader(ColNum)) Then
                Report.oExcel.oCells(Report.ExcelRowNum, ColNum).PutValue(0)
              Else
                Report.oExcel.oCells(Report.ExcelRowNum, ColNum).PutValue(MyDataReader(ColNum))
              End If

            Case Else

          End Select

        Next

        ' Every detail row gets a fixed height of 12, then ExcelRowNum moves to the next row.
        Report.oExcel.oCells.SetRowHeight(Report.ExcelRowNum, 12)
        Report.ExcelRowNum = Report.ExcelRowNum + 1

      ' The first column is written without a leading comma and every later one with it. Text is
      ' wrapped in double quotes, dates are formatted, and everything else takes the numeric
      ' branch.
      Case "CSV"

        If Report.ReportFields(0).DataType = "A" Then
          If IsDBNull(MyDataReader(0)) Then
            s = ""
          Else
            s = CStr(MyDataReader(0))
          End If
          Report.tw.Write(Chr(34) & s & Chr(34))
        ElseIf Report.ReportFields(0).DataType = "D" Then
          If IsDBNull(MyDataReader(0)) Then
            s = ""
          Else
            s = Format(MyDataReader(0), Report.ReportFields(0).FormatString)
          End If
          Report.tw.Write(s)

        Else

          If IsDBNull(MyDataReader(0)) Then
            ' A null number is written as a formatted zero, not as an empty field.
            s = Format(0, Report.ReportFields(0).FormatString)
          Else
            s = Format(MyDataReader(0), Report.ReportFields(0).FormatString)
          End If
          ' Commas are stripped so thousands separators do not split the field. "#,##0.00" applied
          ' to 1234.5 gives "1,234.50", which is written as "1234.50".
          s = Replace(s, ",", "")
          Report.tw.Write(s)

        End If

        For ColNum = 1 To Report.NumReportFields - 1
          If Report.ReportFields(ColNum).DataType = "A" Then
            If IsDBNull(MyDataReader(ColNum)) Then
              s = ""
            Else
              s = CStr(MyDataReader(ColNum))
            End If
            Report.tw.Write("," & Chr(34) & s & Chr(34))
          ElseIf Report.ReportFields(ColNum).DataType = "D" Then
            If IsDBNull(MyDataReader(ColNum)) Then
              s = ""
            Else
              s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
            End If
            Report.tw.Write("," & s)

          Else

            If IsDBNull(MyDataReader(ColNum)) Then
              s = Format(0, Report.ReportFields(ColNum).FormatString)
            Else
              s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
            End If
            s = Replace(s, ",", "")
            Report.tw.Write("," & s)

          End If
        Next
        Report.tw.Write(vbCrLf)

      Case "XML"

        ' Each row becomes an element named after OutputFileName, with one child element per field
        ' named after FieldName.
        Report.xw.WriteStartElement(Report.OutputFileName)
        For ColNum = 0 To Report.NumReportFields - 1
          Select Case Report.ReportFields(ColNum).DataType
            Case "A"
              If IsDBNull(MyDataReader(ColNum)) Then
                s = ""
              Else
                s = CStr(MyDataReader(ColNum))
              End If
              Report.xw.WriteElementString(Report.ReportFields(ColNum).FieldName, s)

            Case "D"
              If IsDBNull(MyDataReader(ColNum)) Then
                s = ""
              Else
                ' XML dates always use yyyy-MM-dd, whatever the field's FormatString.
                s = Format(MyDataReader(ColNum), "yyyy-MM-dd")

              End If
              Report.xw.WriteElementString(Report.ReportFields(ColNum).FieldName, s)

            Case "N"
              If IsDBNull(MyDataReader(ColNum)) Then
                ' A null number becomes a formatted zero, as in CSV.
                s = Format(0, Report.ReportFields(ColNum).FormatString)
              Else
                s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
              End If
              Report.xw.WriteElementString(Report.ReportFields(ColNum).FieldName, s)

            Case Else

          End Select

        Next

        Report.xw.WriteEndElement()



      Case "ViewPrint"

        ' Each call adds one row to the detail table. The index it occupies is the ViewPrintRowNum
        ' value used for the link below.
        Response.Write("<TR>" & vbCrLf)
        For ColNum = 0 To Report.NumReportFields - 1
          Select Case Report.ReportFields(ColNum).DataType
            Case "A"
              If IsDBNull(MyDataReader(ColNum)) Then
                s = ""
              Else
                s = CStr(MyDataReader(ColNum))
              End If
              ' Ampersands are escaped and the text is trimmed, then each double space becomes "
              ' &nbsp;" so the browser keeps it: "A  B" becomes "A &nbsp;B".
              s = Trim(Replace(s, "&", "&amp;"))
              s = Replace(s, "  ", " &nbsp;")
              ' The blank group value becomes "Not Specified". The drill-down script reads this
              ' text back, and GetDrillDownParams turns it into an empty value again.
              If s = "" And Report.ReportFields(ColNum).GroupBy = "Y" Then
                s = "Not Specified"
              End If
              ' In summary mode with drill-down on, the cell in column NumGroups becomes a link
              ' that calls dd with this row's index in the detail table.
              If Report.DetailSummaryFlag = "S" And ColNum = Report.NumGroups And Not Report.DrillDown.DrillDownToID = "NA" Then
                Response.Write("<TD" & Report.ReportStyles.ReportDetailStyle & "><A CLASS=DD TITLE='Drill Down' HREF=JavaScript:dd(" & CStr(Report.ViewPrintRowNum) & ")>" & s & "</A></TD>" & vbCrLf)
              Else
                Response.Write("<TD" & Report.ReportStyles.ReportDetailStyle & ">" & s & "</TD>" & vbCrLf)
              End If

            Case "D"
              If IsDBNull(MyDataReader(ColNum)) Then
                ' For a null date, a group-by column shows a blank cell and any other column shows
                ' "Not Specified", the reverse of the text rule above.
                If Report.ReportFields(ColNum).GroupBy = "Y" Then
                  s = "&nbsp;"
                Else
                  s = "Not Specified"
                End If
              Else
                s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
              End If
              If Report.DetailSummaryFlag = "S" And ColNum = Report.NumGroups And Not Report.DrillDown.DrillDownToID = "NA" Then
                Response.Write("<TD CLASS=DC" & Report.ReportStyles.ReportDetailStyle & "><A CLASS=DD TITLE='Drill Down' HREF=JavaScript:dd(" & CStr(Report.ViewPrintRowNum) & ")>" & s & "</A></TD>" & vbCrLf)
              Else
                Response.Write("<TD CLASS=DC" & Report.ReportStyles.ReportDetailStyle & ">" & s & "</TD>" & vbCrLf)
              End If

            Case "N"
              If IsDBNull(MyDataReader(ColNum)) Then
                ' Numbers are right-aligned through the DR class. A null shows as a formatted
                ' zero.
                Response.Write("<TD CLASS=DR" & Report.ReportStyles.ReportDetailStyle & ">" & Format(0, Report.ReportFields(ColNum).FormatString) & "</TD>" & vbCrLf)
              Else
                Response.Write("<TD CLASS=DR" & Report.ReportStyles.ReportDetailStyle & ">" & Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString) & "</TD>" & vbCrLf)
              End If

            Case Else

          End Select
        Next
        Response.Write("</TR>" & vbCrLf)

        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 1

      Case "PDF", "HTML"

        Report.tw.Write("<TR>" & vbCrLf)
        'Write out the field values for the report
        For ColNum = 0 To Report.NumReportFields - 1

          ' HTML relies on the CSS classes. PDF has no stylesheet, so it uses ALIGN, VALIGN=TOP
          ' and the font wrappers from SetReportStyles.
          If Report.OutputFormat = "HTML" Then

            Select Case Report.ReportFields(ColNum).DataType
              Case "A"
                If IsDBNull(MyDataReader(ColNum)) Then
                  s = ""
                Else
                  s = CStr(MyDataReader(ColNum))
                End If
                s = Trim(Replace(s, "&", "&amp;"))
                s = Replace(s, "  ", " &nbsp;")

                Report.tw.Write("<TD" & Report.ReportStyles.ReportDetailStyle & ">" & s & "</TD>" & vbCrLf)
              Case "D"
                If IsDBNull(MyDataReader(ColNum)) Then
                  s = "&nbsp;"
                Else
                  s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
                End If
                Report.tw.Write("<TD CLASS=DC" & Report.ReportStyles.ReportDetailStyle & ">" & s & "</TD>" & vbCrLf)

              Case "N"
                If IsDBNull(MyDataReader(ColNum)) Then
                  Report.tw.Write("<TD CLASS=DR" & Report.ReportStyles.ReportDetailStyle & ">" & Format(0, Report.ReportFields(ColNum).FormatString) & "</TD>" & vbCrLf)
                Else
                  Report.tw.Write("<TD CLASS=DR" & Report.ReportStyles.ReportDetailStyle & ">" & Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString) & "</TD>" & vbCrLf)
                End If

              Case Else


            End Select

          Else

            Select Case Report.ReportFields(ColNum).DataType
              Case "A"
                If IsDBNull(MyDataReader(ColNum)) Then
                  s = ""
                Else
                  s = CStr(MyDataReader(ColNum))
                End If
                s = Trim(Replace(s, "&", "&amp;"))
                s = Replace(s, "  ", " &nbsp;")
                ' In PDF an empty text cell gets &nbsp; so the cell still renders.
                If s = "" Then
                  s = "&nbsp;"
                End If
                Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportDetailStyle & " VALIGN=TOP>" & Report.ReportStyles.ReportDetailFont & s & Report.ReportStyles.ReportDetailFontEnd & "</TD>" & vbCrLf)
              Case "D"
                If IsDBNull(MyDataReader(ColNum)) Then
                  s = "&nbsp;"
                Else
                  s = Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString)
                End If
                Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportDetailStyle & " VALIGN=TOP>" & Report.ReportStyles.ReportDetailFont & s & Report.ReportStyles.ReportDetailFontEnd & "</TD>" & vbCrLf)

              Case "N"
                If IsDBNull(MyDataReader(ColNum)) Then
                  Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportDetailStyle & " VALIGN=TOP>" & Report.ReportStyles.ReportDetailFont & Format(0, Report.ReportFields(ColNum).FormatString) & Report.ReportStyles.ReportDetailFontEnd & "</TD>" & vbCrLf)
                Else
                  Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportDetailStyle & " VALIGN=TOP>" & Report.ReportStyles.ReportDetailFont & Format(MyDataReader(ColNum), Report.ReportFields(ColNum).FormatString) & Report.ReportStyles.ReportDetailFontEnd & "</TD>" & vbCrLf)
                End If

              Case Else

            End Select
          End If
        Next
        Report.tw.Write("</TR>" & vbCrLf)

        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 1

    End Select

    ' Both updates run for every format, including CSV and XML. NumDetailRows is the count shown
    ' on the grand total.
    Report.LastRowType = "D"

    'Increment the Detail Row Count
    Report.NumDetailRows = Report.NumDetailRows + 1

  End Sub
  ''' <summary>
  ''' Writes the subtotal row for level GroupNum from LastValue(GroupNum) and SubTotals(GroupNum,
  ''' column). The caller sets those values and GroupNum. Levels above 4 use the level-4 styles, so
  ''' SetReportStyles' five entries are enough.
  ''' </summary>
  Public Sub WriteReportSubTotal(ByRef Report As ReportType, ByRef Response As System.Web.HttpResponse, ByRef Session As System.Web.SessionState.HttpSessionState)

    Dim o As Object
    Dim ColNum As Integer


    Select Case Report.OutputFormat

      ' Only "Excel" matches here. For "ExcelNoTotal" no case runs, so no row is written and
      ' ExcelRowNum does not move.
      Case "Excel"

        'First 4 blank leading cells
        If Report.GroupNum > 0 Then
          ' Columns to the left of the label get the level's style and stay empty.
          For ColNum = 0 To Report.GroupNum - 1

            If Report.GroupNum <= 4 Then
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportGroup(Report.GroupNum)
            Else
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportGroup(4)
            End If

          Next
        End If


        If Report.GroupNum <= 4 Then
          Report.oExcel.oCells(Report.ExcelRowNum, Report.GroupNum).Style = Report.ExcelStyles.ReportGroup(Report.GroupNum)
        Else
          Report.oExcel.oCells(Report.ExcelRowNum, Report.GroupNum).Style = Report.ExcelStyles.ReportGroup(4)
        End If

        ' The label goes in column GroupNum, as in "East Total:".
        Report.oExcel.oCells(Report.ExcelRowNum, Report.GroupNum).PutValue(Report.LastValue(Report.GroupNum) & " Total:")


        For ColNum = Report.GroupNum + 1 To Report.NumReportFields - 1

          If Report.ReportFields(ColNum).DataType = "N" Then
            'Numeric Total

            If Report.GroupNum <= 4 Then
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportGroup_N(Report.GroupNum)
            Else
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportGroup_N(4)
            End If

            ' Subtotals are written as formatted text rather than numbers.
            Report.oExcel.oCells(Report.ExcelRowNum, ColNum).PutValue(Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString))

          Else
            'Empty Character Cell

            If Report.GroupNum <= 4 Then
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportGroup(Report.GroupNum)
            Else
              Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportGroup(4)
            End If

          End If
        Next

        ' Advancing by two leaves one empty row after each subtotal.
        Report.ExcelRowNum = Report.ExcelRowNum + 2



      Case "ViewPrint"

        ' One subtotal row plus one blank row are added to the detail table.
        Response.Write("<TR>" & vbCrLf)

        'Write out the subtotal
        'First 4 blank leading cells
        If Report.GroupNum > 0 Then

          ' A single blank cell spans the first GroupNum columns and is left out at level 0. At
          ' level 2, that cell spans columns 0-1, the label sits in column 2 and values start at
          ' column 3, so the row still covers NumReportFields columns.
          If Report.GroupNum <= 4 Then
            Response.Write("<TD COLSPAN=" & Report.GroupNum & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">&nbsp;</TD>" & vbCrLf)
          Else
            Response.Write("<TD COLSPAN=" & Report.GroupNum & Report.ReportStyles.GroupStyle(4) & ">&nbsp;</TD>" & vbCrLf)
          End If

        End If

        'After escaping any & characters, write out the Subtotal for the Group-By Field.
        o = Replace(Report.LastValue(Report.GroupNum), "&", "&amp;")
        ' The group value gets the same & and double-space treatment as detail text, but it is not
        ' trimmed.
        o = Replace(o, "  ", " &nbsp;")
        If Report.GroupNum <= 4 Then
          Response.Write("<TD" & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">" & Report.ReportStyles.GroupFont(Report.GroupNum) & o & " Total:" & Report.ReportStyles.GroupFontEnd(Report.GroupNum) & "</TD>" & vbCrLf)
        Else
          Response.Write("<TD" & Report.ReportStyles.GroupStyle(4) & ">" & Report.ReportStyles.GroupFont(4) & o & " Total:" & Report.ReportStyles.GroupFontEnd(4) & "</TD>" & vbCrLf)
        End If


        'Write out the subtotals at the appropriate column positions.
        'All other columns will be output as a blank field.
        For ColNum = Report.GroupNum + 1 To Report.NumReportFields - 1

          If Report.ReportFields(ColNum).DataType = "N" Then

            If Report.GroupNum <= 4 Then
              Response.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">" & Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString) & "</TD>" & vbCrLf)
            Else
              Response.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.GroupStyle(4) & ">" & Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString) & "</TD>" & vbCrLf)
            End If

          Else
            'Empty Character Cell

            If Report.GroupNum <= 4 Then
              Response.Write("<TD" & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">&nbsp;</TD>" & vbCrLf)
            Else
              Response.Write("<TD" & Report.ReportStyles.GroupStyle(4) & ">&nbsp;</TD>" & vbCrLf)
            End If

          End If

        Next

        ' Two table rows are written here, so ViewPrintRowNum is advanced twice and later
        ' dd(rowNum) indices still point at the right rows.
        Response.Write("</TR>" & vbCrLf)
        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 1
        Response.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 1

      Case "PDF", "HTML"

        ' Same layout as ViewPrint, written to tw, with the level's font wrappers around the label
        ' and values.
        Report.tw.Write("<TR>" & vbCrLf)

        'Write out the subtotal
        'First 4 blank leading cells
        If Report.GroupNum > 0 Then
          If Report.GroupNum <= 4 Then
            Report.tw.Write("<TD COLSPAN=" & Report.GroupNum & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">&nbsp;</TD>" & vbCrLf)
          Else
            Report.tw.Write("<TD COLSPAN=" & Report.GroupNum & Report.ReportStyles.GroupStyle(4) & ">&nbsp;</TD>" & vbCrLf)
          End If

        End If

        'After escaping any "&" characters, write out the Subtotal for the Group-By Field.
        o = Replace(Report.LastValue(Report.GroupNum), "&", "&amp;")
        o = Replace(o, "  ", " &nbsp;")
        If Report.GroupNum <= 4 Then
          Report.tw.Write("<TD" & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">" & Report.ReportStyles.GroupFont(Report.GroupNum) & o & " Total:" & Report.ReportStyles.GroupFontEnd(Report.GroupNum) & "</TD>" & vbCrLf)
        Else
          Report.tw.Write("<TD" & Report.ReportStyles.GroupStyle(4) & ">" & Report.ReportStyles.GroupFont(4) & o & " Total:" & Report.ReportStyles.GroupFontEnd(4) & "</TD>" & vbCrLf)
        End If


        'Write out the subtotals at the appropriate column positions.
        'All other columns will be output as a blank field.
        For ColNum = Report.GroupNum + 1 To Report.NumReportFields - 1

          If Report.ReportFields(ColNum).DataType = "N" Then
            ' HTML aligns values with a text-align style; PDF uses the ALIGN attribute.
            If Report.OutputFormat = "HTML" Then

              If Report.GroupNum <= 4 Then
                Report.tw.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">" & Report.ReportStyles.GroupFont(Report.GroupNum) & Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString) & Report.ReportStyles.GroupFontEnd(Report.GroupNum) & "</TD>" & vbCrLf)
              Else
                Report.tw.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.GroupStyle(4) & ">" & Report.ReportStyles.GroupFont(4) & Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString) & Report.ReportStyles.GroupFontEnd(4) & "</TD>" & vbCrLf)
              End If

            Else
              'This is a PDF File being Generated
              If Report.GroupNum <= 4 Then
                Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">" & Report.ReportStyles.GroupFont(Report.GroupNum) & Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString) & Report.ReportStyles.GroupFontEnd(Report.GroupNum) & "</TD>" & vbCrLf)
              Else
                Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.GroupStyle(4) & ">" & Report.ReportStyles.GroupFont(4) & Format(Report.SubTotals(Report.GroupNum, ColNum), Report.ReportFields(ColNum).FormatString) & Report.ReportStyles.GroupFontEnd(4) & "</TD>" & vbCrLf)
              End If


            End If
          Else
            If Report.GroupNum <= 4 Then
              Report.tw.Write("<TD" & Report.ReportStyles.GroupStyle(Report.GroupNum) & ">&nbsp;</TD>" & vbCrLf)
            Else
              Report.tw.Write("<TD" & Report.ReportStyles.GroupStyle(4) & ">&nbsp;</TD>" & vbCrLf)
            End If

          End If

        Next

        Report.tw.Write("</TR>" & vbCrLf)
        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 1

        Report.tw.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 1

      ' CSV and XML have no subtotal rows.
      Case "CSV"

        'Do nothing.

      Case "XML"

        'Do nothing

    End Select

    ' Set for every format, including those that wrote nothing.
    Report.LastRowType = "S"

  End Sub
  ''' <summary>
  ''' Writes the grand total row from Totals and closes the output: it ends the HTML table and page,
  ''' or the XML root. Column 0 holds the label, so Totals(0) is never shown. "ExcelNoTotal" matches
  ''' no case.
  ''' </summary>
  Public Sub WriteReportTotal(ByRef Report As ReportType, ByRef Response As System.Web.HttpResponse, ByRef Session As System.Web.SessionState.HttpSessionState)
    Dim ColNum As Integer


    Select Case Report.OutputFormat
      Case "Excel"

        ' Moving down first leaves one empty row after the last detail row. After a subtotal,
        ' which already advanced by two, there are two empty rows.
        Report.ExcelRowNum = Report.ExcelRowNum + 1
        Report.oExcel.oCells(Report.ExcelRowNum, 0).Style = Report.ExcelStyles.ReportTotal
        If Report.DetailSummaryFlag = "D" Then
          ' In detail mode the count is added: 12345 rows show as "Grand Total:  (12,345
          ' Records)".
          Report.oExcel.oCells(Report.ExcelRowNum, 0).PutValue("Grand Total:  (" & Format(Report.NumDetailRows, "#,##0") & " Records)")
        Else
          Report.oExcel.oCells(Report.ExcelRowNum, 0).PutValue("Grand Total:")
        End If

        For ColNum = 1 To Report.NumReportFields - 1

          If Report.ReportFields(ColNum).DataType = "N" Then
            Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportTotal_N
            ' Grand totals go in as formatted text in the right-aligned total style. Other columns
            ' are only styled.
            Report.oExcel.oCells(Report.ExcelRowNum, ColNum).PutValue(Format(Report.Totals(ColNum), Report.ReportFields(ColNum).FormatString))
          Else
            'Empty Cell
            Report.oExcel.oCells(Report.ExcelRowNum, ColNum).Style = Report.ExcelStyles.ReportTotal
          End If
        Next

      Case "ViewPrint"

        ' A blank row, then the total row, then the table is closed.
        Response.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)

        Response.Write("<TR>" & vbCrLf)

        If Report.DetailSummaryFlag = "D" Then
          Response.Write("<TD ALIGN=LEFT " & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "Grand Total: &nbsp;&nbsp;(" & Format(Report.NumDetailRows, "#,##0") & " Records)" & Report.ReportStyles.ReportHeaderFontEnd & "</TD>" & vbCrLf)
        Else
          Response.Write("<TD ALIGN=LEFT " & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "Grand Total:" & Report.ReportStyles.ReportHeaderFontEnd & "</TD>" & vbCrLf)
        End If

        For ColNum = 1 To Report.NumReportFields - 1

          If Report.ReportFields(ColNum).DataType = "N" Then

            Response.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.ReportHeaderStyle & "><B>" & Format(Report.Totals(ColNum), Report.ReportFields(ColNum).FormatString) & "</B></TD>" & vbCrLf)
          Else
            'Empty Cell
            Response.Write("<TD" & Report.ReportStyles.ReportHeaderStyle & ">&nbsp;</TD>" & vbCrLf)

          End If
        Next
        Response.Write("</TR>")
        Response.Write("</TABLE>")

        Response.Write("<BR><BR>" & vbCrLf)
        ' SubmitFormDIV receives the form that dd() builds, and StatusDIV the progress message.
        ' Both start hidden and off-screen.
        Response.Write("<DIV ID='SubmitFormDIV' style='position:absolute; visibility:hidden; left:-999; top:-999'>" & vbCrLf)
        Response.Write("</DIV>" & vbCrLf)
        Response.Write("<DIV ID=StatusDIV STYLE='position:absolute;visibility:hidden; left:-999;top:-999'></DIV>" & vbCrLf)

        ' Closes the page opened by WriteReportHeader, so nothing more can follow for ViewPrint.
        Response.Write("</BODY></HTML>")
        'ViewPrintRowNum is used to determine the starting row of all the detail rows for the drill-down routine
        Report.ViewPrintRowNum = Report.ViewPrintRowNum + 2

      ' Same total row for PDF and HTML, with the font wrappers around the text. Only HTML adds
      ' breaks after the table.
      Case "PDF", "HTML"

        Report.tw.Write("<TR><TD COLSPAN=" & Report.NumReportFields & Report.ReportStyles.ReportBlankRowStyle & ">&nbsp;</TD></TR>" & vbCrLf)
        Report.tw.Write("<TR>" & vbCrLf)

        If Report.DetailSummaryFlag = "D" Then
          Report.tw.Write("<TD ALIGN=LEFT " & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "<B>Grand Total:</B> &nbsp;&nbsp;(" & Format(Report.NumDetailRows, "#,##0") & " Records)" & Report.ReportStyles.ReportHeaderFontEnd & "</TD>" & vbCrLf)
        Else
          Report.tw.Write("<TD ALIGN=LEFT " & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "<B>Grand Total:</B>" & Report.ReportStyles.ReportHeaderFontEnd & "</TD>" & vbCrLf)
        End If

        For ColNum = 1 To Report.NumReportFields - 1

          If Report.ReportFields(ColNum).DataType = "N" Then

            If Report.OutputFormat = "HTML" Then

              Report.tw.Write("<TD STYLE='text-align:" & Report.ReportFields(ColNum).Alignment & "'" & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "<B>" & Format(Report.Totals(ColNum), Report.ReportFields(ColNum).FormatString) & "</B>" & Report.ReportStyles.ReportHeaderFontEnd & "</TD>" & vbCrLf)
            Else
              'This is a PDF File Being Generated
              Report.tw.Write("<TD ALIGN=" & Report.ReportFields(ColNum).Alignment & Report.ReportStyles.ReportHeaderStyle & ">" & Report.ReportStyles.ReportHeaderFont & "<B>" & Format(Report.Totals(ColNum), Report.ReportFields(ColNum).FormatString) & "</B>" & Report.ReportStyles.ReportHeaderFontEnd & "</TD>" & vbCrLf)
            End If

          Else
            'Empty Cell
            Report.tw.Write("<TD" & Report.ReportStyles.ReportHeaderStyle & ">&nbsp;</TD>" & vbCrLf)
          End If

        Next


        Report.tw.Write("</TR>")
        Report.tw.Write("</TABLE>")
        If Report.OutputFormat = "HTML" Then
          Report.tw.Write("<BR><BR>" & vbCrLf)
        End If

        Report.tw.Write("</BODY></HTML>")

      ' CSV needs no closing. XML closes the "document" element opened by the header.
      Case "CSV"

        'Do nothing.

      Case "XML"

        'Closing document tag
        Report.xw.WriteEndElement()

    End Select


  End Sub

  ''' <summary>
  ''' Fills ExcelStyles or ReportStyles for the chosen format. It must run before the writers, which
  ''' read these values. CSV and XML match no case and leave the styles empty, and their writers
  ''' never read them.
  ''' </summary>
  Public Sub SetReportStyles(ByRef Report As ReportType)

    'These Style parts are placed inside the table, TD, and TR HTML tags.
    'This allows for easy initialization and specification of font and background colors that vary throughout the 
    'report.
    'All styles have a corresponding ending tag except for the report table style
    Dim I As Integer
    Dim J As Integer


    Select Case Report.OutputFormat
      Case "Excel", "ExcelNoTotal"

        'ReportTitle Excel Style
        I = Report.oExcel.oStyles.Add()
        ' Each style follows the same pattern: Add creates a style in the workbook and returns its
        ' index, the Style object is fetched by that index, and its properties are then set
        ' through the reference held in ExcelStyles.
        Report.ExcelStyles.ReportTitle = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportTitle.Name = "ReportTitle"
        Report.ExcelStyles.ReportTitle.Font.Name = "Arial"
        Report.ExcelStyles.ReportTitle.Font.Size = 11
        Report.ExcelStyles.ReportTitle.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportTitle.Font.IsBold = True

        'ReportSubTitle Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportSubTitle = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportSubTitle.Name = "ReportSubTitle"
        Report.ExcelStyles.ReportSubTitle.Font.Name = "Arial"
        Report.ExcelStyles.ReportSubTitle.Font.Size = 10
        Report.ExcelStyles.ReportSubTitle.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportSubTitle.Font.IsItalic = True

        'ReportDate Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportDate = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportDate.Name = "ReportDate"
        Report.ExcelStyles.ReportDate.Font.Name = "Arial"
        Report.ExcelStyles.ReportDate.Font.Size = 10
        Report.ExcelStyles.ReportDate.Font.Color = Drawing.Color.Navy
        ' The date is right-aligned because the header puts it in the last report column.
        Report.ExcelStyles.ReportDate.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'ReportFilter1 Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportFilter1 = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportFilter1.Name = "ReportFilter1"
        Report.ExcelStyles.ReportFilter1.Font.Name = "Arial"
        Report.ExcelStyles.ReportFilter1.Font.Size = 8
        Report.ExcelStyles.ReportFilter1.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportFilter1.Font.IsBold = False

        'ReportFilter2 Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportFilter2 = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportFilter2.Name = "ReportFilter2"
        Report.ExcelStyles.ReportFilter2.Font.Name = "Arial"
        Report.ExcelStyles.ReportFilter2.Font.Size = 8
        Report.ExcelStyles.ReportFilter2.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportFilter2.Font.IsBold = False

        'ReportHeader_L Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportHeader_L = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportHeader_L.Name = "ReportHeader_L"
        Report.ExcelStyles.ReportHeader_L.Font.Name = "Arial"
        Report.ExcelStyles.ReportHeader_L.Font.Size = 8
        Report.ExcelStyles.ReportHeader_L.Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportHeader_L.Font.IsBold = True
        Report.ExcelStyles.ReportHeader_L.Pattern = Aspose.Excel.BackgroundType.Solid
        Report.ExcelStyles.ReportHeader_L.ForegroundColor = Drawing.Color.Navy
        ' The three heading styles differ only in alignment. WriteReportHeader picks one from each
        ' field's Alignment.
        Report.ExcelStyles.ReportHeader_L.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Left
        Report.ExcelStyles.ReportHeader_L.IsTextWrapped = True

        'ReportHeader_C Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportHeader_C = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportHeader_C.Name = "ReportHeader_C"
        Report.ExcelStyles.ReportHeader_C.Font.Name = "Arial"
        Report.ExcelStyles.ReportHeader_C.Font.Size = 8
        Report.ExcelStyles.ReportHeader_C.Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportHeader_C.Font.IsBold = True
        Report.ExcelStyles.ReportHeader_C.Pattern = Aspose.Excel.BackgroundType.Solid
        Report.ExcelStyles.ReportHeader_C.ForegroundColor = Drawing.Color.Navy
        Report.ExcelStyles.ReportHeader_C.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Center
        Report.ExcelStyles.ReportHeader_C.IsTextWrapped = True

        'ReportHeader_R Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportHeader_R = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportHeader_R.Name = "ReportHeader_R"
        Report.ExcelStyles.ReportHeader_R.Font.Name = "Arial"
        Report.ExcelStyles.ReportHeader_R.Font.Size = 8
        Report.ExcelStyles.ReportHeader_R.Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportHeader_R.Font.IsBold = True
        Report.ExcelStyles.ReportHeader_R.Pattern = Aspose.Excel.BackgroundType.Solid
        Report.ExcelStyles.ReportHeader_R.ForegroundColor = Drawing.Color.Navy
        Report.ExcelStyles.ReportHeader_R.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right
        Report.ExcelStyles.ReportHeader_R.IsTextWrapped = True

        'Report Group Header Style Array
        ReDim Report.ExcelStyles.ReportGroup(4)
        'Header ReportGroup(0) Excel Style
        I = Report.oExcel.oStyles.Add()
        ' The ReDim above creates entries 0 to 4, matching the cap of 4 in WriteReportSubTotal.
        Report.ExcelStyles.ReportGroup(0) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup(0).Name = "ReportGroup0"
        Report.ExcelStyles.ReportGroup(0).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup(0).Font.Size = 8
        Report.ExcelStyles.ReportGroup(0).Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportGroup(0).Font.IsBold = True
        Report.ExcelStyles.ReportGroup(0).ForegroundColor = Drawing.Color.Teal

        'Header ReportGroup(1) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup(1) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup(1).Name = "ReportGroup1"
        Report.ExcelStyles.ReportGroup(1).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup(1).Font.Size = 8
        Report.ExcelStyles.ReportGroup(1).Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportGroup(1).Font.IsBold = True

        'Header ReportGroup(2) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup(2) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup(2).Name = "ReportGroup2"
        Report.ExcelStyles.ReportGroup(2).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup(2).Font.Size = 8
        Report.ExcelStyles.ReportGroup(2).Font.Color = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup(2).Font.IsBold = True

        'Header ReportGroup(3) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup(3) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup(3).Name = "ReportGroup3"
        Report.ExcelStyles.ReportGroup(3).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup(3).Font.Size = 8
        Report.ExcelStyles.ReportGroup(3).Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportGroup(3).Font.IsItalic = True

        'Header ReportGroup(4) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup(4) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup(4).Name = "ReportGroup4"
        Report.ExcelStyles.ReportGroup(4).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup(4).Font.Size = 8
        Report.ExcelStyles.ReportGroup(4).Font.Color = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup(4).Font.IsItalic = True

        'Report Group Numeric Header Style Array
        ReDim Report.ExcelStyles.ReportGroup_N(4)

        'Header ReportGroup_N(0) Excel Style
        I = Report.oExcel.oStyles.Add()
        ' These styles are the right-aligned versions used for the numbers on subtotal rows.
        Report.ExcelStyles.ReportGroup_N(0) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_N(0).Name = "ReportGroup_N0"
        Report.ExcelStyles.ReportGroup_N(0).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_N(0).Font.Size = 8
        Report.ExcelStyles.ReportGroup_N(0).Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportGroup_N(0).Font.IsBold = True
        Report.ExcelStyles.ReportGroup_N(0).ForegroundColor = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup_N(0).HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'Header ReportGroup_N(1) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_N(1) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_N(1).Name = "ReportGroup_N1"
        Report.ExcelStyles.ReportGroup_N(1).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_N(1).Font.Size = 8
        Report.ExcelStyles.ReportGroup_N(1).Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportGroup_N(1).Font.IsBold = True
        Report.ExcelStyles.ReportGroup_N(1).HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'Header ReportGroup_N(2) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_N(2) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_N(2).Name = "ReportGroup_N2"
        Report.ExcelStyles.ReportGroup_N(2).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_N(2).Font.Size = 8
        Report.ExcelStyles.ReportGroup_N(2).Font.Color = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup_N(2).Font.IsBold = True
        Report.ExcelStyles.ReportGroup_N(2).HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'Header ReportGroup_N(3) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_N(3) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_N(3).Name = "ReportGroup_N3"
        Report.ExcelStyles.ReportGroup_N(3).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_N(3).Font.Size = 8
        Report.ExcelStyles.ReportGroup_N(3).Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportGroup_N(3).Font.IsItalic = True
        Report.ExcelStyles.ReportGroup_N(3).HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'Header ReportGroup_N(4) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_N(4) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_N(4).Name = "ReportGroup_N4"
        Report.ExcelStyles.ReportGroup_N(4).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_N(4).Font.Size = 8
        Report.ExcelStyles.ReportGroup_N(4).Font.Color = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup_N(4).Font.IsItalic = True
        Report.ExcelStyles.ReportGroup_N(4).HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'Report Group Center Header Style Array
        ReDim Report.ExcelStyles.ReportGroup_C(4)

        'Header ReportGroup_C(0) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_C(0) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_C(0).Name = "ReportGroup_C0"
        Report.ExcelStyles.ReportGroup_C(0).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_C(0).Font.Size = 8
        Report.ExcelStyles.ReportGroup_C(0).Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportGroup_C(0).Font.IsBold = True
        Report.ExcelStyles.ReportGroup_C(0).ForegroundColor = Drawing.Color.Teal

        'Header ReportGroup_C(1) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_C(1) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_C(1).Name = "ReportGroup_C1"
        Report.ExcelStyles.ReportGroup_C(1).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_C(1).Font.Size = 8
        Report.ExcelStyles.ReportGroup_C(1).Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportGroup_C(1).Font.IsBold = True

        'Header ReportGroup_C(2) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_C(2) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_C(2).Name = "ReportGroup_C2"
        Report.ExcelStyles.ReportGroup_C(2).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_C(2).Font.Size = 8
        Report.ExcelStyles.ReportGroup_C(2).Font.Color = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup_C(2).Font.IsBold = True

        'Header ReportGroup_C(3) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_C(3) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_C(3).Name = "ReportGroup_C3"
        Report.ExcelStyles.ReportGroup_C(3).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_C(3).Font.Size = 8
        Report.ExcelStyles.ReportGroup_C(3).Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportGroup_C(3).Font.IsItalic = True

        'Header ReportGroup_C(4) Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportGroup_C(4) = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportGroup_C(4).Name = "ReportGroup_C4"
        Report.ExcelStyles.ReportGroup_C(4).Font.Name = "Arial"
        Report.ExcelStyles.ReportGroup_C(4).Font.Size = 8
        Report.ExcelStyles.ReportGroup_C(4).Font.Color = Drawing.Color.Teal
        Report.ExcelStyles.ReportGroup_C(4).Font.IsItalic = True

        'ReportDetail Alpha Excel Style 
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportDetail_A = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportDetail_A.Name = "ReportDetail_A"
        Report.ExcelStyles.ReportDetail_A.Font.Name = "Arial"
        Report.ExcelStyles.ReportDetail_A.Font.Size = 8
        Report.ExcelStyles.ReportDetail_A.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportDetail_A.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Left
        Report.ExcelStyles.ReportDetail_A.Number = 49
        Report.ExcelStyles.ReportDetail_A.IsTextWrapped = True
        Report.ExcelStyles.ReportDetail_A.VerticalAlignment = Aspose.Excel.TextAlignmentType.Top

        'ReportDetail Alpha Numeric Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportDetail_AN = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportDetail_AN.Name = "ReportDetail_AN"
        Report.ExcelStyles.ReportDetail_AN.Font.Name = "Arial"
        Report.ExcelStyles.ReportDetail_AN.Font.Size = 8
        Report.ExcelStyles.ReportDetail_AN.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportDetail_AN.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Left
        Report.ExcelStyles.ReportDetail_AN.Number = 49
        Report.ExcelStyles.ReportDetail_AN.IsTextWrapped = True
        Report.ExcelStyles.ReportDetail_AN.VerticalAlignment = Aspose.Excel.TextAlignmentType.Top

        'ReportDetail Date Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportDetail_D = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportDetail_D.Name = "ReportDetail_D"
        Report.ExcelStyles.ReportDetail_D.Font.Name = "Arial"
        Report.ExcelStyles.ReportDetail_D.Font.Size = 8
        Report.ExcelStyles.ReportDetail_D.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportDetail_D.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Center
        Report.ExcelStyles.ReportDetail_D.VerticalAlignment = Aspose.Excel.TextAlignmentType.Top

        'ReportDetail Numeric Style
        'This Excel Style is used before the individual Column Excel Styles get set with Format specifiers.
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportDetail_N = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportDetail_N.Name = "ReportDetail_N"
        Report.ExcelStyles.ReportDetail_N.Font.Name = "Arial"
        Report.ExcelStyles.ReportDetail_N.Font.Size = 8
        Report.ExcelStyles.ReportDetail_N.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportDetail_N.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right
        Report.ExcelStyles.ReportDetail_N.VerticalAlignment = Aspose.Excel.TextAlignmentType.Top

        'ReportDetail Center Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportDetail_C = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportDetail_C.Name = "ReportDetail_C"
        Report.ExcelStyles.ReportDetail_C.Font.Name = "Arial"
        Report.ExcelStyles.ReportDetail_C.Font.Size = 8
        Report.ExcelStyles.ReportDetail_C.Font.Color = Drawing.Color.Navy
        Report.ExcelStyles.ReportDetail_C.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right
        Report.ExcelStyles.ReportDetail_C.VerticalAlignment = Aspose.Excel.TextAlignmentType.Top

        'Report Total Excel Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportTotal = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportTotal.Name = "ReportTotal"
        Report.ExcelStyles.ReportTotal.Font.Name = "Arial"
        Report.ExcelStyles.ReportTotal.Font.Size = 8
        Report.ExcelStyles.ReportTotal.Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportTotal.Font.IsBold = True
        Report.ExcelStyles.ReportTotal.Pattern = Aspose.Excel.BackgroundType.Solid
        Report.ExcelStyles.ReportTotal.ForegroundColor = Drawing.Color.Navy

        'Center and numeric total Style
        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportTotal_C = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportTotal_C.Name = "ReportTotal_C"
        Report.ExcelStyles.ReportTotal_C.Font.Name = "Arial"
        Report.ExcelStyles.ReportTotal_C.Font.Size = 8
        Report.ExcelStyles.ReportTotal_C.Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportTotal_C.Font.IsBold = True
        Report.ExcelStyles.ReportTotal_C.Pattern = Aspose.Excel.BackgroundType.Solid
        Report.ExcelStyles.ReportTotal_C.ForegroundColor = Drawing.Color.Navy

        I = Report.oExcel.oStyles.Add()
        Report.ExcelStyles.ReportTotal_N = Report.oExcel.oStyles(I)
        Report.ExcelStyles.ReportTotal_N.Name = "ReportTotal_N"
        Report.ExcelStyles.ReportTotal_N.Font.Name = "Arial"
        Report.ExcelStyles.ReportTotal_N.Font.Size = 8
        Report.ExcelStyles.ReportTotal_N.Font.Color = Drawing.Color.White
        Report.ExcelStyles.ReportTotal_N.Font.IsBold = True
        Report.ExcelStyles.ReportTotal_N.Pattern = Aspose.Excel.BackgroundType.Solid
        Report.ExcelStyles.ReportTotal_N.ForegroundColor = Drawing.Color.Navy
        Report.ExcelStyles.ReportTotal_N.HorizontalAlignment = Aspose.Excel.TextAlignmentType.Right

        'Add separate styles for all the numeric, and formatted report fields.
        ReDim Report.ExcelDetailColumnStyles(Report.NumReportFields - 1)
        ' The array is sized to all fields, but the loop fills only the "N" entries.
        For I = 0 To Report.NumReportFields - 1
          Select Case Report.ReportFields(I).DataType
            Case "A" 'Do nothing
            Case "D" 'Do nothing
            Case "N"
              'Start to build Column Detail Formatting Style
              J = Report.oExcel.oStyles.Add()
              ' Each numeric column gets its own style, so it can carry its own FormatString while
              ' looking like ReportDetail_N.
              Report.ExcelDetailColumnStyles(I) = Report.oExcel.oStyles(J)
              ' Str adds a leading space for non-negative numbers and Trim removes it, so column 3
              ' gets the name "ColumnStyle3", which is unique per column.
              Report.ExcelDetailColumnStyles(I).Name = "ColumnStyle" & Trim(Str(I))

              'Just start with copying the attributes from the Number Detail Style
              Report.ExcelDetailColumnStyles(I).Font.Name = Report.ExcelStyles.ReportDetail_N.Font.Name
              Report.ExcelDetailColumnStyles(I).Font.Size = Report.ExcelStyles.ReportDetail_N.Font.Size
              Report.ExcelDetailColumnStyles(I).Font.Color = Report.ExcelStyles.ReportDetail_N.Font.Color
              Report.ExcelDetailColumnStyles(I).Font.IsBold = Report.ExcelStyles.ReportDetail_N.Font.IsBold
              Report.ExcelDetailColumnStyles(I).Font.IsItalic = Report.ExcelStyles.ReportDetail_N.Font.IsItalic
              Report.ExcelDetailColumnStyles(I).HorizontalAlignment = Report.ExcelStyles.ReportDetail_N.HorizontalAlignment
              Report.ExcelDetailColumnStyles(I).VerticalAlignment = Report.ExcelStyles.ReportDetail_N.VerticalAlignment

              'Set the Custom Excel Format Code for the Number Column Style
              Report.ExcelDetailColumnStyles(I).Custom = Report.ReportFields(I).FormatString

          End Select
        Next

      ' PDF output embeds no stylesheet, so its styles are inline attributes such as BGCOLOR plus
      ' FONT tags, which the writers wrap around the text.
      Case "PDF"


        'This is actually a formatting string that gets placed in the HTML <Table> tag.
        Report.ReportStyles.ReportTableStyle = " BORDER=0 CELLPADDING=0 CELLSPACING=0"

        'Report title style/font; This is the ReportName field in the Report Table
        Report.ReportStyles.ReportTitleStyle = "" 'Currently no style needs to be specified 
        'for the ReportTitle (e.g. BGCOLOR=SteelBlue).
        Report.ReportStyles.ReportTitleFont = "<FONT SIZE=+1><B>"
        Report.ReportStyles.ReportTitleFontEnd = "</B></FONT>"

        'Report SubTitle style/font; This is the NLSubTitle field in the Report Table
        Report.ReportStyles.ReportSubTitleStyle = "" 'Currently no style needs to be specified 
        'for the NLSubTitle (e.g. BGCOLOR=Teal).
        Report.ReportStyles.ReportSubTitleFont = "<FONT SIZE=+1><I>"
        Report.ReportStyles.ReportSubTitleFontEnd = "</I></FONT>"

        'Report Date style/font; 
        Report.ReportStyles.ReportDateStyle = "" 'Currently no style needs to be specified 
        Report.ReportStyles.ReportDateFont = ""
        Report.ReportStyles.ReportDateFontEnd = ""

        'Report FIlter style/font; 
        Report.ReportStyles.ReportFilterStyle = "" 'Currently no style needs to be specified 
        Report.ReportStyles.ReportFilterFont = ""
        Report.ReportStyles.ReportFilterFontEnd = ""

        'Report Column Header definitions; Output as <TH> tags
        Report.ReportStyles.ReportHeaderStyle = " BGCOLOR=#000060"
        ' In PDF, heading and total cells get a dark background with white text, and detail cells
        ' a light grey background.
        Report.ReportStyles.ReportHeaderFont = "<FONT COLOR=White>"
        Report.ReportStyles.ReportHeaderFontEnd = "</FONT>"

        'Report Detail Row definitions; Output as <TD> tags
        Report.ReportStyles.ReportDetailStyle = " BGCOLOR=#F5F5F5"
        Report.ReportStyles.ReportDetailFont = ""
        Report.ReportStyles.ReportDetailFontEnd = ""

        'Report Blank Row definitions; <TD> tags
        Report.ReportStyles.ReportBlankRowStyle = ""

        'Report Group Header definitions; Output as <TH> tags
        'All the hierarchical groups have their respective total contained in this header
        ReDim Report.ReportStyles.GroupStyle(4)
        ' Five entries, 0 to 4, one per group level.
        ReDim Report.ReportStyles.GroupFont(4)
        ReDim Report.ReportStyles.GroupFontEnd(4)

        'Header Group(0)
        Report.ReportStyles.GroupStyle(0) = " BGCOLOR=Teal"
        Report.ReportStyles.GroupFont(0) = "<FONT COLOR=White><B>"
        Report.ReportStyles.GroupFontEnd(0) = "</B></FONT>"

        'Header Group(1)
        Report.ReportStyles.GroupStyle(1) = ""
        Report.ReportStyles.GroupFont(1) = "<B>"
        Report.ReportStyles.GroupFontEnd(1) = "</B>"

        'Header Group(2)
        Report.ReportStyles.GroupStyle(2) = " "
        ' A style of a single space, as set for levels 2 to 4 here, leaves the tag as "<TD >" and
        ' adds no attribute.
        Report.ReportStyles.GroupFont(2) = "<FONT COLOR=Teal><B>"
        Report.ReportStyles.GroupFontEnd(2) = "</B></FONT>"

        'Header Group(3)
        Report.ReportStyles.GroupStyle(3) = " "
        Report.ReportStyles.GroupFont(3) = "<I>"
        Report.ReportStyles.GroupFontEnd(3) = "</I>"

        'Header Group(4)
        Report.ReportStyles.GroupStyle(4) = " "
        Report.ReportStyles.GroupFont(4) = "<FONT COLOR=Teal><I>"
        Report.ReportStyles.GroupFontEnd(4) = "</I></FONT>"

      ' ViewPrint and HTML use CLASS names resolved by the stylesheet the header links or embeds.
      ' The ID=ReportTable given to the table is what dd() looks up, and TotalWidth sets its
      ' width.
      Case "ViewPrint", "HTML"
        'This is actually a formatting string that gets placed in the HTML <Table> tag.
        Report.ReportStyles.ReportTableStyle = " ID=ReportTable CLASS=ReportTable STYLE='width:" & Report.TotalWidth & "'"

        'Some HTML styles in CLASS=?? format have been moved to the CSS style file

        'Report title style/font; This is the ReportName field in the Report Table
        Report.ReportStyles.ReportTitleStyle = " CLASS=T"
        Report.ReportStyles.ReportTitleFont = ""
        Report.ReportStyles.ReportTitleFontEnd = ""

        'Report SubTitle style/font; This is the NLSubTitle field in the Report Table
        Report.ReportStyles.ReportSubTitleStyle = " CLASS=ST"
        Report.ReportStyles.ReportSubTitleFont = ""
        Report.ReportStyles.ReportSubTitleFontEnd = ""

        'Report Date style/font; 
        Report.ReportStyles.ReportDateStyle = " CLASS=DT"
        Report.ReportStyles.ReportDateFont = ""
        Report.ReportStyles.ReportDateFontEnd = ""

        'Report FIlter style/font; 
        Report.ReportStyles.ReportFilterStyle = " CLASS=F"
        Report.ReportStyles.ReportFilterFont = ""
        Report.ReportStyles.ReportFilterFontEnd = ""

        'Report Column Header definitions; Output as <TH> tags
        Report.ReportStyles.ReportHeaderStyle = " CLASS=H"
        Report.ReportStyles.ReportHeaderFont = ""
        Report.ReportStyles.ReportHeaderFontEnd = ""

        'Report Detail Row definitions; Output as <TD> tags
        Report.ReportStyles.ReportDetailStyle = ""
        ' The detail style is empty because the writers put CLASS=DC and CLASS=DR directly into
        ' date and number cells.
        Report.ReportStyles.ReportDetailStyle_C = " CLASS=DC"
        Report.ReportStyles.ReportDetailStyle_R = " CLASS=DR"
        Report.ReportStyles.ReportDetailFont = ""
        Report.ReportStyles.ReportDetailFontEnd = ""

        'Report Blank Row definitions; <TD> tags
        Report.ReportStyles.ReportBlankRowStyle = " CLASS=BL"

        'Report Group Header definitions; Output as <TH> tags
        'All the hierarchical groups have their respective total contained in this header
        ReDim Report.ReportStyles.GroupStyle(4)
        ReDim Report.ReportStyles.GroupFont(4)
        ReDim Report.ReportStyles.GroupFontEnd(4)

        'Header Group(0)
        Report.ReportStyles.GroupStyle(0) = " CLASS=ST0"
        Report.ReportStyles.GroupFont(0) = ""
        Report.ReportStyles.GroupFontEnd(0) = ""

        'Header Group(1)
        Report.ReportStyles.GroupStyle(1) = " CLASS=ST1"
        Report.ReportStyles.GroupFont(1) = ""
        Report.ReportStyles.GroupFontEnd(1) = ""

        'Header Group(2)
        Report.ReportStyles.GroupStyle(2) = " CLASS=ST2"
        Report.ReportStyles.GroupFont(2) = ""
        Report.ReportStyles.GroupFontEnd(2) = ""

        'Header Group(3)
        Report.ReportStyles.GroupStyle(3) = " CLASS=ST3"
        Report.ReportStyles.GroupFont(3) = ""
        Report.ReportStyles.GroupFontEnd(3) = ""

        'Header Group(4)
        Report.ReportStyles.GroupStyle(4) = " CLASS=ST4"
        Report.ReportStyles.GroupFont(4) = ""
        Report.ReportStyles.GroupFontEnd(4) = ""


    End Select

  End Sub
  ''' <summary>
  ''' Reads the drill-down form posted by dd(): ddNumParams and the numbered ddFieldNames,
  ''' ddOperators and ddValues fields. It checks each field and operator, fills DrillDownParams,
  ''' builds DrillDownWHEREClause with @@@ markers for dates, and builds an HTML description for the
  ''' page header.
  ''' </summary>
  Public Sub GetDrillDownParams(ByRef DrillDown As GlobalModule.DrillDownType, ByRef DataSourceColumns() As DataSourceColumnsType, ByRef Request As System.Web.HttpRequest)

    Dim DrillDownFilterDescription As New System.Text.StringBuilder("")
    Dim I As Integer
    Dim J As Integer
    Dim ColumnFound As Boolean

    'Get the Filter Description Paramaters for display in the Drill-Down Filter Description.
    DrillDown.DrillDownWHEREClause.Remove(0, DrillDown.DrillDownWHEREClause.Length)
    ' Clears the builder so a repeated call does not append to an earlier clause.
    DrillDown.DrillDownParamsCount = CInt(Request.Form("ddNumParams"))
    ' With a count of zero, ReDim to -1 gives an empty array, the loop is skipped and the
    ' description stays empty.
    ReDim DrillDown.DrillDownParams(DrillDown.DrillDownParamsCount - 1)

    DrillDownFilterDescription.Remove(0, DrillDownFilterDescription.Length)
    ' The bold heading appears only when there is at least one parameter.
    If DrillDown.DrillDownParamsCount > 0 Then DrillDownFilterDescription.Append("<B>Drill-Down Filter:</B>&nbsp; ")


    'Load the Drill-Down Params
    'They are stored as "ddFieldNames#, ddOperators#, ddValues#"
    'in the form post to the GenerateReport.aspx.vb page when clicking
    'on the drill-down link.

    'The parameters are then loaded into the DrillDownParams structure array.

    For I = 0 To DrillDown.DrillDownParamsCount - 1

      DrillDown.DrillDownParams(I).FieldName = Request.Form("ddFieldNames" & CStr(I))

      'Get the correct DataType corresponding to the Filter and parsable in SQL code.
      ColumnFound = False
      ' The posted name must equal a ColumnName exactly, and the column's DataType is taken from
      ' it. An unknown name throws an ArgumentException naming the form field, so only known
      ' column names reach the clause text.
      For J = 0 To DataSourceColumns.Length - 1
        If DataSourceColumns(J).ColumnName = DrillDown.DrillDownParams(I).FieldName Then
          DrillDown.DrillDownParams(I).FieldName = DataSourceColumns(J).ColumnName
          DrillDown.DrillDownParams(I).DataType = DataSourceColumns(J).DataType
          ColumnFound = True
          Exit For
        End If
      Next
      If Not ColumnFound Then
        Throw New ArgumentException("Unknown drill-down field name.", "ddFieldNames" & CStr(I))
      End If

      DrillDown.DrillDownParams(I).Operator = Request.Form("ddOperators" & CStr(I))
      ' Only "=" and "IN" are accepted. Any other operator throws before the clause is extended.
      Select Case DrillDown.DrillDownParams(I).Operator
        Case "=", "IN"
        Case Else
          Throw New ArgumentException("Unknown drill-down operator.", "ddOperators" & CStr(I))
      End Select
      DrillDown.DrillDownParams(I).Values = Request.Form("ddValues" & CStr(I))

      ' "Not Specified", written by WriteReportDetail for blank values, comes back here and
      ' becomes the empty string, which is then matched as ''.
      If DrillDown.DrillDownParams(I).Values = "Not Specified" Then
        DrillDown.DrillDownParams(I).Values = ""
      End If


      'Create the Drill-Down Filter:   e.g.  Warehouse = 'MEM' AND Daterequired = '01/01/04' ...

      DrillDown.DrillDownWHEREClause.Append(DrillDown.DrillDownParams(I).FieldName & " ")
      DrillDown.DrillDownWHEREClause.Append(DrillDown.DrillDownParams(I).Operator & " ")
      ' A date adds only the @@@ marker. Its value stays in Values for MakeWHEREClause to bind in
      ' order. For IN, quotes are removed and commas become "','", so MEM,NYC becomes
      ' ('MEM','NYC').
      If DrillDown.DrillDownParams(I).DataType = "D" Then
        DrillDown.DrillDownWHEREClause.Append("@@@")
      ElseIf DrillDown.DrillDownParams(I).Operator = "IN" Then
        'A list of quoted values: 'MEM','NYC'
        DrillDown.DrillDownWHEREClause.Append("('" & Replace(Replace(DrillDown.DrillDownParams(I).Values, "'", ""), ",", "','") & "') ")
      Else
        ' For "=", the value is quoted with embedded quotes doubled: O'Neil becomes 'O''Neil'.
        DrillDown.DrillDownWHEREClause.Append("'" & Replace(DrillDown.DrillDownParams(I).Values, "'", "''") & "' ")
      End If
      ' Terms are joined by AND, giving for example "Warehouse = 'MEM'  AND DateRequired = @@@".
      If I < DrillDown.DrillDownParamsCount - 1 Then
        DrillDown.DrillDownWHEREClause.Append(" AND ")
      End If

      'Get the field Description for the Filter.
      For J = 0 To DataSourceColumns.Length - 1
        ' Looks up the column again to put its Description in bold before the condition text.
        If DataSourceColumns(J).ColumnName = DrillDown.DrillDownParams(I).FieldName Then
          DrillDownFilterDescription.Append("<B>" & DataSourceColumns(J).Description & "</B> ")
          Exit For
        End If
      Next

      'Write out the Drill-Down Filters descriptions.

      Select Case DrillDown.DrillDownParams(I).Operator
        Case "="
          ' An empty "=" value reads "Was Not Specified". The Append of "" before it adds nothing.
          If DrillDown.DrillDownParams(I).Values = "" Then
            DrillDownFilterDescription.Append("")
            DrillDownFilterDescription.Append("Was Not Specified")
          Else
            DrillDownFilterDescription.Append("<FONT COLOR=Teal><B>Equals</B></FONT> ")
            DrillDownFilterDescription.Append(System.Web.HttpUtility.HtmlEncode(DrillDown.DrillDownParams(I).Values))
          End If
        Case "IN"
          ' IN values are shown after removing quotes and HTML-encoding them.
          DrillDownFilterDescription.Append("<FONT COLOR=Teal><B>Is One Of</B></FONT> ")
          DrillDownFilterDescription.Append(System.Web.HttpUtility.HtmlEncode(Replace(DrillDown.DrillDownParams(I).Values, "'", "")))
      End Select

      If I < DrillDown.DrillDownParamsCount - 1 Then
        DrillDownFilterDescription.Append(" and ")
      End If

    Next

    ' Stored as a string. WriteReportHeader shows it below the filter descriptions.
    DrillDown.DrillDownFilterDescription = DrillDownFilterDescription.ToString

  End Sub
  ''' <summary>
  ''' Joins the base filter clause, the report filter clause and the drill-down clause into one
  ''' WHERE clause. Each @@@ marker is replaced in order by a parameter name, and the matching
  ''' DateTime is appended to ParameterArray at the same index. Returns "WHERE ..." or a single
  ''' space.
  ''' </summary>
  Public Function MakeWHEREClause(ByVal UserID As String, ByRef Report As ReportType, ByVal BaseFilterWHEREClause As String, ByVal WHEREClause As String, ByVal DataSourceParameterString As String, ByRef ParameterArray() As DateTime) As String

    'This function actually swaps out the filter definition WHERE clause with the actual filter paramers, and returns this string
    'This string is then tacked on to the Report SQL string as the WHERE clause.
    'It also saves the actual parameators in the Report Parameter array.
    Dim FilterNum As Integer
    Dim DrillDownParamNum As Integer

    Dim commandDSC As IDbCommand
    Dim connectionDSC As IDbConnection
    Dim FilterDef As String
    Dim ParameterIndex As Integer
    Dim ParameterPrefix As String
    Dim ParamNum As Integer
    Dim ParamData() As String
    Dim FilterReader As IDataReader
    Dim DrillDownWHEREClause As String
    Dim sql As New System.Text.StringBuilder("")

    ' GetDataObjects supplies the connection and command for the configured provider. The
    ' connection is opened on every call, even when no marker needs a lookup, and closed before
    ' the result is built.
    Call GetDataObjects(ApplicationDataProviderName, connectionDSC, commandDSC)
    connectionDSC.ConnectionString = ApplicationConnectionString
    connectionDSC.Open()
    commandDSC.Connection = connectionDSC

    ' One index runs across all three clauses and starts at 0 on each call. ParameterArray is
    ' therefore rebuilt from the start, and each parameter name is unique.
    ParameterIndex = 0
    ' The first character of DataSourceParameterString is the prefix. "@" gives names like "@p0";
    ' "?" means positional markers.
    ParameterPrefix = Left(DataSourceParameterString, 1)

    If Not BaseFilterWHEREClause = "" Then
      ' The lookups run only when the base clause contains markers.
      If InStr(BaseFilterWHEREClause, "@@@") > 0 Then
        'Since multiple filters can be used on the companion reports, because there are no permissions
        'on the companion reports, this insures more than one filter is always used.

        'Get the FilterDef Recordset
        sql.Remove(0, sql.Length)
        ' Finds this user's filter of type 'B' for the report's data source, with quotes doubled
        ' in the values.
        sql.Append("SELECT FilterID FROM Filter WHERE UserID='" & Replace(UserID, "'", "''") & "' AND DataSourceID='" & Replace(Report.DataSourceID, "'", "''") & "' AND FilterType='B'")
        commandDSC.CommandText = sql.ToString
        FilterReader = commandDSC.ExecuteReader

        ' Only the first returned row is read.
        FilterReader.Read()
        FilterDef = FilterReader.Item(0)

        FilterReader.Close()
        'Get FilterDetail recordset 
        sql.Remove(0, sql.Length)
        ' Reads only date-type details, ordered by FilterNumber. That order decides which value is
        ' bound to which marker, so it has to match the order of the @@@ markers in the clause.
        sql.Append("SELECT fd.ColumnName,dsc.DataType,fd.Parameters FROM FilterDetail fd INNER JOIN DataSourceColumns dsc ON (dsc.ColumnName = fd.ColumnName) AND dsc.DataSourceID = '" & Replace(Report.DataSourceID, "'", "''") & "' WHERE fd.FilterID = '" & Replace(FilterDef, "'", "''") & "' AND dsc.DataType = 'D' ORDER BY fd.FilterNumber")
        commandDSC.CommandText = sql.ToString
        FilterReader = commandDSC.ExecuteReader

        ' Each detail's Parameters field is a comma list. "01/01/2004,01/31/2004" gives two dates,
        ' which take the next two markers, such as @p0 and @p1.
        Do While FilterReader.Read = True

          'Get all the field values needed in the local arrays
          ParamData = Split(FilterReader.Item("Parameters"), ",")

          'Each field value can have multiple filter values.
          'This loop handles each of the field values.
          For ParamNum = 0 To UBound(ParamData)

            ' ReDim Preserve grows the array by one and keeps the earlier values.
            ReDim Preserve ParameterArray(ParameterIndex)
            ParameterArray(ParameterIndex) = CDate(ParamData(ParamNum))

            ' With "?", every remaining marker becomes "?" at once, since positional markers carry
            ' no index. The array still gets one entry per value, in order.
            Select Case ParameterPrefix
              Case "?"
                'With ODBC Driver or Access Database
                BaseFilterWHEREClause = Replace(BaseFilterWHEREClause, "@@@", "?", 1, -1)

              Case Else
                ' With a count of 1, only the leftmost remaining marker is replaced, so the names
                ' run p0, p1, ... from left to right.
                BaseFilterWHEREClause = Replace(BaseFilterWHEREClause, "@@@", ParameterPrefix & "p" & ParameterIndex.ToString, 1, 1)

            End Select

            ParameterIndex = ParameterIndex + 1

          Next

        Loop

        FilterReader.Close()
      End If
    End If

    'Swap in the parameters of the Report Filters WHERE Clause
    If Not WHEREClause = "" Then
      If InStr(WHEREClause, "@@@") > 0 Then
        'Loop through each filterid in the Report Filter array.

        For FilterNum = 0 To UBound(Report.Filter)

          'Get FilterDetail recordset 
          sql.Remove(0, sql.Length)
          ' The same binding is done for each report filter, in the order of Report.Filter,
          ' continuing the shared index.
          sql.Append("SELECT fd.ColumnName,dsc.DataType,fd.Parameters FROM FilterDetail fd INNER JOIN DataSourceColumns dsc ON (dsc.ColumnName = fd.ColumnName) AND dsc.DataSourceID = '" & Replace(Report.DataSourceID, "'", "''") & "' WHERE fd.FilterID = '" & Replace(Report.Filter(FilterNum).FilterID, "'", "''") & "' AND dsc.DataType = 'D' ORDER BY fd.FilterNumber")
          commandDSC.CommandText = sql.ToString
          FilterReader = commandDSC.ExecuteReader


          Do While FilterReader.Read = True

            'Get all the field values needed in the local arrays
            ParamData = Split(FilterReader.Item("Parameters"), ",")

            'Each field value can have multiple filter values.
            'This loop handles each of the field values.
            For ParamNum = 0 To UBound(ParamData)

              ReDim Preserve ParameterArray(ParameterIndex)
              ParameterArray(ParameterIndex) = CDate(ParamData(ParamNum))

              Select Case ParameterPrefix
                Case "?"
                  'With ODBC Driver or Access Database
                  WHEREClause = Replace(WHEREClause, "@@@", "?", 1, -1)

                Case Else
                  WHEREClause = Replace(WHEREClause, "@@@", ParameterPrefix & "p" & ParameterIndex.ToString, 1, 1)

              End Select

              ParameterIndex = ParameterIndex + 1

            Next

          Loop

          FilterReader.Close()

        Next
      End If
    End If

    ' Works on a local copy, so Report.DrillDown.DrillDownWHEREClause keeps its markers for any
    ' later call. The base and filter clauses are ByVal, so the caller's strings are also
    ' unchanged.
    DrillDownWHEREClause = Report.DrillDown.DrillDownWHEREClause.ToString
    If Report.DrillDown.DrillDownParamsCount > 0 Then ' If drill down was enabled then Do this...

      If InStr(DrillDownWHEREClause, "@@@") > 0 Then

        For DrillDownParamNum = 0 To UBound(Report.DrillDown.DrillDownParams)
          ' Only date parameters consume markers, matching GetDrillDownParams, which writes @@@
          ' only for dates. The other values are already literals in the clause.
          If Report.DrillDown.DrillDownParams(DrillDownParamNum).DataType = "D" Then 'Does not look up DSC filters

            'All date fields can be placed in here
            ReDim Preserve ParameterArray(ParameterIndex)
            ' The posted drill-down value is converted with CDate and bound at the next index.
            ParameterArray(ParameterIndex) = CDate(Report.DrillDown.DrillDownParams(DrillDownParamNum).Values)

            Select Case ParameterPrefix
              Case "?"
                'With ODBC Driver or Access Database
                DrillDownWHEREClause = Replace(DrillDownWHEREClause, "@@@", "?", 1, -1)

              Case Else
                DrillDownWHEREClause = Replace(DrillDownWHEREClause, "@@@", ParameterPrefix & "p" & ParameterIndex.ToString, 1, 1)

            End Select

            ParameterIndex = ParameterIndex + 1

          End If
        Next
      End If

    End If

    ' All lookups are done, so the connection is closed and both objects are disposed before the
    ' result is assembled.
    connectionDSC.Close()
    commandDSC.Dispose()
    connectionDSC.Dispose()

    'Determine if Drill-Down Where Clause Exists and tack it on to the end of the SQL Statement
    If Not BaseFilterWHEREClause = "" Then
      ' The non-empty parts are joined with " AND " after "WHERE ", in the fixed order base,
      ' filter, drill-down. Each result ends with a space.
      If Not WHEREClause = "" Then
        If Not DrillDownWHEREClause = "" Then
          ' Example: base "A", filter "B" and drill-down "C" give "WHERE A AND B AND C ".
          MakeWHEREClause = "WHERE " & BaseFilterWHEREClause & " AND " & WHEREClause & " AND " & DrillDownWHEREClause & " "
        Else

          MakeWHEREClause = "WHERE " & BaseFilterWHEREClause & " AND " & WHEREClause & " "
        End If
      Else
        If Not DrillDownWHEREClause = "" Then
          MakeWHEREClause = "WHERE " & BaseFilterWHEREClause & " AND " & DrillDownWHEREClause & " "
        Else

          MakeWHEREClause = "WHERE " & BaseFilterWHEREClause & " "
        End If
      End If

    Else
      If Not WHEREClause = "" Then
        If Not DrillDownWHEREClause = "" Then
          MakeWHEREClause = "WHERE " & WHEREClause & " AND " & DrillDownWHEREClause & " "
        Else

          MakeWHEREClause = "WHERE " & WHEREClause & " "
        End If
      Else
        If Not DrillDownWHEREClause = "" Then
          MakeWHEREClause = "WHERE " & DrillDownWHEREClause & " "
        Else

          ' With no conditions, a single space is returned and no WHERE keyword, so the caller can
          ' append the result unchanged.
          MakeWHEREClause = " "
        End If
      End If
    End If

  End Function
End Module
