Imports System
Imports System.Data
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Builds the report designer's client-side setup by writing four JavaScript functions into the
''' response: initDataSourceList, initFieldList, initReportList and initReport. Each function fills
''' client arrays from database rows. The data source is chosen first, from the query string or else
''' the session, and checked against what the user may see. That ID then filters the columns and
''' saved reports. The column pass also fills fieldName, which initReport uses to turn saved column
''' names into field indexes. Every value placed in a script string literal goes through JsEncode,
''' and any error is recorded in session and handed to DisplayError.aspx.
''' </summary>
Public Class ReportDesigner
	Inherits System.Web.UI.Page

	Public Sub Main()
		Dim selectedDataSourceID As String
		Dim i As Integer
		Dim valueOne As Double
		Dim valueTwo As Double
		Dim example As Double
		Dim exampleFormatted As String
		Dim fieldName() As String
		Dim fieldIndex As Integer
		Dim lastFieldIndex As Integer
		Dim firstAlphaField As Integer
		Dim firstNumericField As Integer
		Dim cmd As IDbCommand
		Dim conn As IDbConnection
		Dim fieldCnt As Integer
		Dim dr As IDataReader
		Dim reportCnt As Integer
		Dim reportAbsolutePosition As Integer
		Dim reportID As String
		Dim reportFound As Boolean
		Dim doNew As Boolean
		Dim index As Integer
		Dim sql As New StringBuilder("")

		Try

			'-- make sure logged in
			If Session("User.UserID") = "" Then
				' Anything already written is discarded so that only the logon page's output
				' reaches the browser, and Return skips all the script generation.
				Response.Clear()
				Server.Execute("Logon.aspx")
				Return
			End If

			'-- get params

			selectedDataSourceID = Request.QueryString("DataSourceID")
			If selectedDataSourceID = "" Then
				selectedDataSourceID = Session("LastDataSourceID")
			End If

			reportID = Request.QueryString("ReportID")
			If reportID = "" Then
				reportID = Session("LastReportID")
			End If

			' One connection and one command are reused for every query below, so each reader must
			' be closed before the next ExecuteReader.
			GetDataObjects(ApplicationDataProviderName, conn, cmd)
			conn.ConnectionString = ApplicationConnectionString
			conn.Open()
			cmd.Connection = conn

			sql.Remove(0, sql.Length)
			' Users flagged "Y" see every data source; others see only those linked to their
			' UserID. Replace doubles single quotes so the value stays inside the SQL literal.
			If Session("User.AccessAllDataSources") = "Y" Then
				sql.Append("SELECT DataSourceID,DataSourceName FROM DataSource ORDER BY DataSourceName")
			Else
				sql.Append("SELECT uds.DataSourceID,ds.DataSourceName FROM UserDataSource uds INNER JOIN DataSource ds ON uds.DataSourceID = ds.DataSourceID WHERE uds.UserID = '" & Replace(Session("User.UserID"), "'", "''") & "' ORDER BY ds.DataSourceName")
			End If
			cmd.CommandText = sql.ToString

			dr = cmd.ExecuteReader()
			Response.Write("function initDataSourceList()" & vbCrLf)
			Response.Write("{" & vbCrLf)
			i = 0
			Dim dataSourceFound As Boolean = False
			While dr.Read()
				' When no ID came from the query string or session, the first row in name order
				' becomes the selection.
				If selectedDataSourceID = "" And i = 0 Then
					selectedDataSourceID = dr("DataSourceID")
				End If
				If selectedDataSourceID = dr("DataSourceID") Then dataSourceFound = True
				Response.Write("dataSourceIDList[" & CStr(i) & "] = '" & JsEncode(dr("DataSourceID")) & "';" & vbCrLf)
				Response.Write("dataSourceNameList[" & CStr(i) & "] = '" & JsEncode(dr("DataSourceName")) & "';" & vbCrLf)
				i = i + 1
			End While
			'-- a data source that the user may not see shows no columns
			If Not dataSourceFound Then selectedDataSourceID = ""
			' The script's dataSourceID gets the resolved selection, which is empty when the
			' requested source was not in the user's list.
			Response.Write("dataSourceID = '" & JsEncode(selectedDataSourceID) & "';" & vbCrLf)
			Response.Write("}" & vbCrLf)
			dr.Close()

			'-- get the columns

			sql.Remove(0, sql.Length)
			sql.Append("SELECT * FROM DataSourceColumns WHERE DataSourceID='" & Replace(selectedDataSourceID, "'", "''") & "' ORDER BY Description")
			cmd.CommandText = sql.ToString
			dr = cmd.ExecuteReader()

			' -1 means no field of that kind was seen, and it is written to the script unchanged.
			fieldCnt = 0
			firstAlphaField = -1
			firstNumericField = -1

			Response.Write("function initFieldList()" & vbCrLf)
			Response.Write("{" & vbCrLf)
			While dr.Read()
				' fieldName grows by one slot per row, so fieldName(k) lines up with fieldNames[k]
				' in the script for the lookup in initReport.
				ReDim Preserve fieldName(fieldCnt)
				fieldName(fieldCnt) = dr("ColumnName")
				Response.Write("fieldList[" & fieldCnt & "] = '" & JsEncode(dr("Description")) & "';" & vbCrLf)
				Response.Write("fieldNames[" & fieldCnt & "] = '" & JsEncode(dr("ColumnName")) & "';" & vbCrLf)
				Response.Write("fieldHeading[" & fieldCnt & "] = '" & JsEncode(dr("Heading")) & "';" & vbCrLf)
				Response.Write("fieldType[" & fieldCnt & "] = '" & JsEncode(dr("DataType")) & "';" & vbCrLf)
				' Width is written without quotes, so it becomes a bare script value.
				Response.Write("fieldWidths[" & fieldCnt & "] = " & dr("Width") & ";" & vbCrLf)
				' Only types A, D and N get alignment, grouping, total and example entries. Rows
				' of any other type still get the lookup entries below.
				Select Case dr("DataType")
					Case "A"
						If firstAlphaField = -1 Then firstAlphaField = fieldCnt
						Response.Write("fieldAlignment[" & fieldCnt & "] = 'LEFT';" & vbCrLf)
						Response.Write("fieldCanGroupBy[" & fieldCnt & "] = true;" & vbCrLf)
						Response.Write("fieldCanTotal[" & fieldCnt & "] = false;" & vbCrLf)
						Response.Write("fieldExamples[" & fieldCnt & "] = new Array('" & JsEncode(dr("ExampleValue1")) & "','" & JsEncode(dr("ExampleValue2")) & "','');" & vbCrLf)
					Case "D"
						' Date fields also count as alpha fields when firstAlphaField is chosen.
						If firstAlphaField = -1 Then firstAlphaField = fieldCnt
						Response.Write("fieldAlignment[" & fieldCnt & "] = 'CENTER';" & vbCrLf)
						Response.Write("fieldCanGroupBy[" & fieldCnt & "] = true;" & vbCrLf)
						Response.Write("fieldCanTotal[" & fieldCnt & "] = false;" & vbCrLf)
						Response.Write("fieldExamples[" & fieldCnt & "] = new Array('" & JsEncode(dr("ExampleValue1")) & "','" & JsEncode(dr("ExampleValue2")) & "','');" & vbCrLf)
					Case "N"
						If firstNumericField = -1 Then firstNumericField = fieldCnt
						Response.Write("fieldAlignment[" & fieldCnt & "] = 'RIGHT';" & vbCrLf)
						Response.Write("fieldCanGroupBy[" & fieldCnt & "] = false;" & vbCrLf)
						Response.Write("fieldCanTotal[" & fieldCnt & "] = true;" & vbCrLf)
						' The third example is the sum of both example values, put through a built
						' pattern. For example, Decimals 2 with a left-side currency symbol "$"
						' gives "\$ #,##0.00", so 1234.5 + 100 shows as "$ 1,334.50". The
						' backslash makes the character after it literal.
						valueOne = dr("ExampleValue1")
						valueTwo = dr("ExampleValue2")
						example = valueOne + valueTwo
						exampleFormatted = "#,##0"
						' With Decimals 0 or less the pattern stays "#,##0", which shows a grouped
						' whole number.
						If dr("Decimals") > 0 Then
							exampleFormatted = exampleFormatted & "."
							For index = 1 To dr("Decimals")
								exampleFormatted = exampleFormatted & "0"
							Next
						End If
						If dr("IsCurrency") = "Y" Then
							If FormattingCurrencyPosition = "Right" Then
								exampleFormatted = exampleFormatted & "\ " & FormattingCurrencySymbol
							Else
								exampleFormatted = "\" & FormattingCurrencySymbol & " " & exampleFormatted
							End If
						End If
						Response.Write("fieldExamples[" & fieldCnt & "] = new Array('" & JsEncode(dr("ExampleValue1")) & "','" & JsEncode(dr("ExampleValue2")) & "','" & JsEncode(Format(example, exampleFormatted)) & "');" & vbCrLf)
				End Select
				If dr("HasLookupList") = "Y" Then
					Response.Write("fieldHasLookupList[" & fieldCnt & "] = true;" & vbCrLf)
				Else
					Response.Write("fieldHasLookupList[" & fieldCnt & "] = false;" & vbCrLf)
				End If
				Response.Write("fieldLookupValues[" & fieldCnt & "] = new Array();" & vbCrLf)
				fieldCnt = fieldCnt + 1
			End While
			' This is -1 when the data source has no columns, so the matching loop in initReport
			' then never runs.
			lastFieldIndex = fieldCnt - 1
			Response.Write(vbCrLf)
			Response.Write("firstAlphaField = " & firstAlphaField & ";" & vbCrLf)
			Response.Write("firstNumericField = " & firstNumericField & ";" & vbCrLf)
			Response.Write("}" & vbCrLf)
			dr.Close()

			'-- get the existing report names

			reportFound = False
			sql.Remove(0, sql.Length)
			' Only this user's reports on the resolved data source are listed, so switching data
			' source changes the list.
			sql.Append("SELECT ReportID,ReportName FROM Report WHERE UserID='" & Replace(Session("User.UserID"), "'", "''") & "' AND DataSourceID='" & Replace(selectedDataSourceID, "'", "''") & "' ORDER BY ReportName")
			cmd.CommandText = sql.ToString
			dr = cmd.ExecuteReader()
			Response.Write("function initReportList()" & vbCrLf)
			Response.Write("{" & vbCrLf)
			' Slot 0 is kept for the "(New Report)" choice, so saved reports start at index 1.
			Response.Write("reportIDList[0] = 'NEW';" & vbCrLf)
			Response.Write("reportNameList[0] = '(New Report)';" & vbCrLf)
			reportAbsolutePosition = 1
			While dr.Read()
				Response.Write("reportIDList[" & reportAbsolutePosition & "] = '" & JsEncode(dr("ReportID")) & "';" & vbCrLf)
				Response.Write("reportNameList[" & reportAbsolutePosition & "] = '" & JsEncode(dr("ReportName")) & "';" & vbCrLf)
				reportAbsolutePosition = reportAbsolutePosition + 1
				' A requested report that is not in this list is cleared below, so a report from
				' another data source or user is never loaded.
				If reportID = dr("ReportID") Then reportFound = True
			End While
			Response.Write("}" & vbCrLf)
			Response.Write(vbCrLf)
			dr.Close()

			If reportFound = False Then
				reportID = ""
			End If

			Response.Write("function initReport()" & vbCrLf)
			Response.Write("{" & vbCrLf)

			' "NEW" or an empty ID skips loading and falls through to the defaults.
			If reportID <> "" And reportID <> "NEW" Then
				sql.Remove(0, sql.Length)
				sql.Append("SELECT * FROM Report WHERE UserID='" & Replace(Session("User.UserID"), "'", "''") & "' AND ReportID='" & Replace(reportID, "'", "''") & "'")
				cmd.CommandText = sql.ToString
				dr = cmd.ExecuteReader()
				If dr.Read() Then
					doNew = False
					Response.Write("reportName = '" & JsEncode(dr("ReportName")) & "';" & vbCrLf)
					Response.Write("reportID = '" & JsEncode(dr("ReportID")) & "';" & vbCrLf)
					' Any flag other than "D" is shown as a summary report.
					If dr("DetailSummaryFlag") = "D" Then
						Response.Write("reportType = 'Detail';" & vbCrLf)
					Else
						Response.Write("reportType = 'Summary';" & vbCrLf)
					End If
					Response.Write("reportTitle = '" & JsEncode(dr("ReportTitle")) & "';" & vbCrLf)
					Response.Write("reportSubTitle = '" & JsEncode(dr("ReportSubTitle")) & "';" & vbCrLf)
					Response.Write("document.getElementById('ReportTitleSPAN').innerHTML = " & Chr(34) & "<A TITLE='Click to change the Report Title' CLASS=ReportTitle HREF=JavaScript:changeReportTitle()>" & JsEncode(Server.HtmlEncode(Convert.ToString(dr("ReportTitle")))) & "</A>" & Chr(34) & ";" & vbCrLf)
					Response.Write("document.getElementById('ReportSubTitleSPAN').innerHTML = " & Chr(34) & "<A TITLE='Click to change the Report SubTitle' CLASS=ReportSubTitle HREF=JavaScript:changeReportSubTitle()>" & JsEncode(Server.HtmlEncode(Convert.ToString(dr("ReportSubTitle")))) & "</A>" & Chr(34) & ";" & vbCrLf)
					Response.Write("drillDownToID = '" & JsEncode(dr("DrillDownToID")) & "';" & vbCrLf)
					dr.Close()

					sql.Remove(0, sql.Length)
					' The join drops saved columns that are no longer defined for this data
					' source. The rest keep their saved ColumnNumber order.
					sql.Append("SELECT rd.* FROM ReportDetail rd INNER JOIN DataSourceColumns dsc ON (dsc.DataSourceID = '" & Replace(selectedDataSourceID, "'", "''") & "' AND dsc.ColumnName = rd.ColumnName) WHERE rd.ReportID='" & Replace(reportID, "'", "''") & "' ORDER BY rd.ColumnNumber")
					cmd.CommandText = sql.ToString
					dr = cmd.ExecuteReader()
					reportCnt = 0
					While dr.Read()
						' The count is raised first, so reportCnt - 1 is the zero-based slot for
						' this row.
						reportCnt = reportCnt + 1
						Response.Write("reportFields[" & reportCnt - 1 & "] = '" & JsEncode(dr("ColumnName")) & "';" & vbCrLf)
						' A linear search finds the column's position in fieldName, and 0 is
						' written when no name matches. fieldCnt is reused as the loop variable
						' because its count is already in lastFieldIndex.
						fieldIndex = 0
						For fieldCnt = 0 To lastFieldIndex
							If fieldName(fieldCnt) = dr("ColumnName") Then
								fieldIndex = fieldCnt
								Exit For
							End If
						Next
						Response.Write("reportFieldsIndex[" & reportCnt - 1 & "] = " & fieldIndex & ";" & vbCrLf)
						Response.Write("reportFieldsOrderBy[" & reportCnt - 1 & "] = '" & JsEncode(dr("OrderBy")) & "';" & vbCrLf)
						' Any value other than "N" counts as true, and the same holds for Total
						' below.
						If dr("GroupBy") = "N" Then
							Response.Write("reportFieldsGroupBy[" & reportCnt - 1 & "] = false;" & vbCrLf)
						Else
							Response.Write("reportFieldsGroupBy[" & reportCnt - 1 & "] = true;" & vbCrLf)
						End If
						If dr("Total") = "N" Then
							Response.Write("reportFieldsTotal[" & reportCnt - 1 & "] = false;" & vbCrLf)
						Else
							Response.Write("reportFieldsTotal[" & reportCnt - 1 & "] = true;" & vbCrLf & vbCrLf)
						End If
					End While
					' This can be 0 when every saved column was dropped by the join.
					Response.Write("numReportFields = " & reportCnt & ";" & vbCrLf & vbCrLf)
				Else
					doNew = True
				End If
				dr.Close()
			Else
				doNew = True
			End If

			' A new or unloadable report starts as a Detail report on the first field, with no
			' ordering, grouping or totals.
			If doNew Then
				Response.Write("reportName = '(untitled)';" & vbCrLf)
				Response.Write("reportID = 'NEW';" & vbCrLf)
				Response.Write("reportType = 'Detail';" & vbCrLf)
				Response.Write("reportTitle = 'Report Title';" & vbCrLf)
				Response.Write("reportSubTitle = 'Report SubTitle';" & vbCrLf & vbCrLf)
				Response.Write("drillDownToID = 'NA';" & vbCrLf)
				Response.Write("reportFields[0] = fieldNames[0];" & vbCrLf)
				Response.Write("reportFieldsIndex[0] = 0;" & vbCrLf)
				Response.Write("reportFieldsOrderBy[0] = 'N';" & vbCrLf)
				Response.Write("reportFieldsGroupBy[0] = false;" & vbCrLf)
				Response.Write("reportFieldsTotal[0] = false;" & vbCrLf)
				Response.Write("numReportFields = 1;" & vbCrLf & vbCrLf)
			End If

			Response.Write("}" & vbCrLf & vbCrLf)

			conn.Close()
			dr = Nothing
			cmd.Dispose()
			conn.Dispose()

		Catch
			' Err details go into session for DisplayError.aspx to show, and Response.Clear
			' discards the partly written script first.
			Session("Err.Number") = Err.Number
			Session("Err.Erl") = Err.Erl
			Session("Err.Description") = Err.Description
			' conn is still Nothing if the failure came before GetDataObjects filled it.
			If Not conn Is Nothing Then conn.Close()
			Response.Clear()
			Server.Execute("DisplayError.aspx")
		End Try

	End Sub


	Sub WriteOutMainMenu()
		WriteMainMenu(Request, Response, Session)
	End Sub


	Private Function JsEncode(ByVal value As Object) As String
		If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
		Dim s As String = CStr(value)
		Dim sb As New StringBuilder(s.Length)
		Dim c As Char
		For Each c In s
			If Char.IsLetterOrDigit(c) OrElse c = " "c OrElse c = "."c OrElse c = ","c OrElse c = "-"c OrElse c = "_"c Then
				sb.Append(c)
			Else
				sb.Append("\u")
				sb.Append(AscW(c).ToString("x4"))
			End If
		Next
		Return sb.ToString()
	End Function


End Class
