Imports System.Data

Public Class SendToResults
	Inherits System.Web.UI.Page

	Public Sub Main()

		Dim sParameterString As String
		Dim bAccessAllDataSources As Boolean
		Dim sAccessibleDataSources As String
		Dim sSendToType As String
		Dim sDataSourceID As String
		Dim sSendToID As String
		Dim sName As String
		Dim sOriginalName As String
		Dim sSendToUserID As String
		Dim dtLastSavedDate As Date

		Dim sReportFilterID As String
		Dim sOriginalReportID As String
		Dim sOriginalReportName As String
		Dim sOriginalFilterID As String
		Dim sOriginalFilterName As String
		Dim sOriginalUserID As String

		Dim iColumnNumber As Integer
		Dim iFilterNumber As Integer

		Dim objSendToCmd As IDbCommand
		Dim objSendToConn As IDbConnection
		Dim objSendToCmd2 As IDbCommand
		Dim objSendToConn2 As IDbConnection
		Dim objSendToReader As IDataReader
		Dim objParam As Object
		Dim sDataSourceName As String

		Dim sDrillDownToID As String

		Dim sDetailSummaryFlag As String

		Dim sReportTitle As String
		Dim sReportSubTitle As String
		Dim sSELECT As String
		Dim sGROUPBY As String
		Dim sORDERBY As String

		Dim sFilterType As String
		Dim sWhereClause As String
		Dim sFilterDescription As String
		Dim sFilterDescriptionTextOnly As String

		Dim sColumnName As String
		Dim sORDERBYDirection As String
		Dim sGROUPBYType As String
		Dim sTotal As String

		Dim sConjunction As String
		Dim sOperator As String
		Dim sParameters As String

		Try
			' An empty session user ID means no one is logged on, so the logon page is rendered in
			' place of this page and nothing else runs.
			If Session("User.UserID") = "" Then
				Response.Clear()
				Server.Execute("Logon.aspx")
				Exit Sub
			End If

			' The posted form supplies every input: SendToType "R" copies a report and any other
			' value copies a filter, and SendToID is the ID of the item being copied.
			sSendToType = Request.Form("SendToType")
			sDataSourceID = Request.Form("DataSourceID")
			sSendToID = Request.Form("SendToID")
			sName = Request.Form("Name")
			sOriginalName = Request.Form("OriginalName")
			sSendToUserID = Request.Form("SendToUserID")

			WriteMainMenu(Request, Response, Session)

			Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
			Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)

			Response.Write("<TR>" & vbCrLf)
			If sSendToType = "R" Then
				Response.Write("<TD CLASS=PageHeader>SEND REPORT TO</TD>" & vbCrLf)
			Else
				Response.Write("<TD CLASS=PageHeader>SEND FILTER TO</TD>" & vbCrLf)
			End If
			Response.Write("</TR>" & vbCrLf)
			Response.Write("</TABLE>" & vbCrLf)
			Response.Write("<BR>" & vbCrLf)

			' The first connection runs all lookups, the header inserts and the reader over detail
			' rows. The second connection exists so that detail rows can be inserted while that
			' reader still holds the first connection open.
			GetDataObjects(ApplicationDataProviderName, objSendToConn, objSendToCmd, sParameterString)
			objSendToConn.ConnectionString = ApplicationConnectionString
			objSendToConn.Open()
			objSendToCmd.Connection = objSendToConn

			GetDataObjects(ApplicationDataProviderName, objSendToConn2, objSendToCmd2, "?")
			objSendToConn2.ConnectionString = ApplicationConnectionString
			objSendToConn2.Open()
			objSendToCmd2.Connection = objSendToConn2

			' ************************************************************************************
			' Check if send to user has permissions to access the data source
			' ************************************************************************************
			sAccessibleDataSources = ""
			objSendToCmd.Parameters.Clear()
			' The result of Read is not checked, so an unknown send-to user makes the field access
			' below fail, and the Catch block shows the error page.
			objSendToCmd.CommandText = "SELECT AccessAllDataSources FROM Users WHERE UserID = " & AddParameter(objSendToCmd, sParameterString, 1, sSendToUserID)
			objSendToReader = objSendToCmd.ExecuteReader()
			objSendToReader.Read()

			' Only "N" restricts the user. Any other value leaves sAccessibleDataSources empty,
			' which the test below treats as access to every data source.
			If objSendToReader("AccessAllDataSources") = "N" Then
				objSendToReader.Close()
				objSendToCmd.Parameters.Clear()
				objSendToCmd.CommandText = "SELECT DataSourceID FROM UserDataSource WHERE UserID = " & AddParameter(objSendToCmd, sParameterString, 1, sSendToUserID)
				objSendToReader = objSendToCmd.ExecuteReader()
				' ",id1,id2,": not empty even when the user may use no data source
				sAccessibleDataSources = ","
				Do While objSendToReader.Read
					sAccessibleDataSources = sAccessibleDataSources & objSendToReader("DataSourceID") & ","
				Loop
			End If
			objSendToReader.Close()

			' Despite its name, the flag ends up meaning "may use this data source". For example,
			' with ",3,7," the search for ",7," matches data source 7. The commas on both sides
			' keep "7" from matching inside ",17,".
			bAccessAllDataSources = False
			If sAccessibleDataSources = "" Then
				bAccessAllDataSources = True
			Else
				If InStr(sAccessibleDataSources, "," & sDataSourceID & ",") > 0 Then
					bAccessAllDataSources = True
				End If
			End If

			' Get Data Source Information
			objSendToCmd.Parameters.Clear()
			objSendToCmd.CommandText = "SELECT DataSourceName FROM DataSource WHERE DataSourceID = " & AddParameter(objSendToCmd, sParameterString, 1, sDataSourceID)
			objSendToReader = objSendToCmd.ExecuteReader()
			objSendToReader.Read()
			' The name is read before the permission branch because the "not authorized" message
			' below needs it.
			sDataSourceName = objSendToReader("DataSourceName")
			objSendToReader.Close()

			If bAccessAllDataSources = True Then

				' Check if the send to user already has a Report by the same name
				objSendToCmd.Parameters.Clear()
				' Names must be unique per target user, data source and type. A match here ends
				' the request with a message before anything is written.
				If sSendToType = "R" Then
					objSendToCmd.CommandText = "SELECT * FROM Report WHERE UserID = " & AddParameter(objSendToCmd, sParameterString, 1, sSendToUserID) & _
						" AND DataSourceID = " & AddParameter(objSendToCmd, sParameterString, 2, sDataSourceID) & _
						" AND ReportName = " & AddParameter(objSendToCmd, sParameterString, 3, sName)
				Else
					objSendToCmd.CommandText = "SELECT * FROM Filter WHERE UserID = " & AddParameter(objSendToCmd, sParameterString, 1, sSendToUserID) & _
						" AND DataSourceID = " & AddParameter(objSendToCmd, sParameterString, 2, sDataSourceID) & _
						" AND FilterName = " & AddParameter(objSendToCmd, sParameterString, 3, sName)
				End If
				objSendToReader = objSendToCmd.ExecuteReader()
				If objSendToReader.Read() Then
					If sSendToType = "R" Then
						Response.Write("<BR><BR><FONT SIZE=2>The user <B>" & Server.HtmlEncode(sSendToUserID) & "</B> already has a Report named <B>'" & Server.HtmlEncode(sName) & "'</B>.<BR><BR>Please try a different name.</FONT>")
					Else
						Response.Write("<BR><BR><FONT SIZE=2>The user <B>" & Server.HtmlEncode(sSendToUserID) & "</B> already has a Filter named <B>'" & Server.HtmlEncode(sName) & "'</B>.<BR><BR>Please try a different name.</FONT>")
					End If
					objSendToReader.Close()
					objSendToReader = Nothing
					objSendToConn.Close()
					objSendToCmd.Dispose()
					objSendToConn2.Dispose()
					objSendToCmd2.Dispose()
					Exit Sub
				End If
				objSendToReader.Close()

				If sSendToType = "R" Then

					' Get the Original Report
					objSendToCmd.Parameters.Clear()
					' The source row is looked up by the current session user as well as the
					' posted ID, so only the logged-on user's own report can be read as the
					' source.
					objSendToCmd.CommandText = "SELECT * FROM Report WHERE UserID = " & AddParameter(objSendToCmd, sParameterString, 1, Session("User.UserID")) & _
						" AND DataSourceID = " & AddParameter(objSendToCmd, sParameterString, 2, sDataSourceID) & _
						" AND ReportID = " & AddParameter(objSendToCmd, sParameterString, 3, sSendToID)
					objSendToReader = objSendToCmd.ExecuteReader()
					objSendToReader.Read()
					sOriginalReportID = objSendToReader("ReportID")
					sOriginalUserID = objSendToReader("UserID")
					sOriginalReportName = objSendToReader("ReportName")
					sReportTitle = objSendToReader("ReportTitle")
					sReportSubTitle = objSendToReader("ReportSubTitle")
					sDetailSummaryFlag = objSendToReader("DetailSummaryFlag")
					dtLastSavedDate = objSendToReader("LastSavedDate")
					sSELECT = objSendToReader("SELECTClause")
					' Null GROUP BY and ORDER BY clauses become empty strings, so the insert below
					' always passes a string value.
					sGROUPBY = IIf(IsDBNull(objSendToReader("GROUPBYClause")), "", objSendToReader("GROUPBYClause"))
					sORDERBY = IIf(IsDBNull(objSendToReader("ORDERBYClause")), "", objSendToReader("ORDERBYClause"))
					sDrillDownToID = objSendToReader("DrillDownToID")
				Else

					' Get the Original Filter
					objSendToCmd.Parameters.Clear()
					objSendToCmd.CommandText = "SELECT * FROM Filter WHERE UserID = " & AddParameter(objSendToCmd, sParameterString, 1, Session("User.UserID")) & _
						" AND DataSourceID = " & AddParameter(objSendToCmd, sParameterString, 2, sDataSourceID) & _
						" AND FilterID = " & AddParameter(objSendToCmd, sParameterString, 3, sSendToID)
					objSendToReader = objSendToCmd.ExecuteReader()
					objSendToReader.Read()
					sOriginalFilterID = objSendToReader("FilterID")
					sOriginalUserID = objSendToReader("UserID")
					sOriginalFilterName = objSendToReader("FilterName")
					sFilterType = objSendToReader("FilterType")
					dtLastSavedDate = objSendToReader("LastSavedDate")
					sWhereClause = objSendToReader("WHEREClause")
					sFilterDescription = objSendToReader("FilterDescription")
					sFilterDescriptionTextOnly = objSendToReader("FilterDescriptionTextOnly")
				End If

				objSendToReader.Close()

				' One new GUID is the key of the copy. It is reused for the header insert, the
				' date update and every copied detail row, so all of them point to the same new
				' record.
				sReportFilterID = GenerateGUID()

				If sSendToType = "R" Then

					' Insert the new report record
					objSendToCmd.Parameters.Clear()
					' The copy keeps the source's titles, flag and clauses but takes the target
					' user and the new name. DrillDownToID is written as the literal 'NA', not the
					' value read above.
					objSendToCmd.CommandText = "INSERT INTO Report " & _
					"(ReportID,UserID,DataSourceID,ReportName,ReportTitle,ReportSubTitle,DetailSummaryFlag,SELECTClause,GROUPBYClause,ORDERBYClause,DrillDownToID) " & _
					"VALUES (" & AddParameter(objSendToCmd, sParameterString, 1, sReportFilterID) & "," & _
					AddParameter(objSendToCmd, sParameterString, 2, sSendToUserID) & "," & _
					AddParameter(objSendToCmd, sParameterString, 3, sDataSourceID) & "," & _
					AddParameter(objSendToCmd, sParameterString, 4, sName) & "," & _
					AddParameter(objSendToCmd, sParameterString, 5, sReportTitle) & "," & _
					AddParameter(objSendToCmd, sParameterString, 6, sReportSubTitle) & "," & _
					AddParameter(objSendToCmd, sParameterString, 7, sDetailSummaryFlag) & "," & _
					AddParameter(objSendToCmd, sParameterString, 8, sSELECT) & "," & _
					AddParameter(objSendToCmd, sParameterString, 9, sGROUPBY) & "," & _
					AddParameter(objSendToCmd, sParameterString, 10, sORDERBY) & ",'" & "NA" & "')"
					' Each AddParameter call appends a parameter in call order. With a "?" marker
					' the placeholders are positional, so the numbering here must follow their
					' order in the SQL text.
					objSendToCmd.ExecuteNonQuery()
					objSendToCmd.Parameters.Clear()
					' LastSavedDate is not in the INSERT. It is copied from the source in a
					' separate step through UpdateDateTimeField after the row exists.
					UpdateDateTimeField(objSendToCmd, sParameterString, "Report", "LastSavedDate", "ReportID='" & sReportFilterID & "'", dtLastSavedDate)
				Else

					' Insert the filter record
					objSendToCmd.Parameters.Clear()
					objSendToCmd.CommandText = "INSERT INTO Filter " & _
					"(FilterID,UserID,DataSourceID,FilterName,FilterType,FilterDescription,FilterDescriptionTextOnly) " & _
					"VALUES (" & AddParameter(objSendToCmd, sParameterString, 1, sReportFilterID) & "," & _
					AddParameter(objSendToCmd, sParameterString, 2, sSendToUserID) & "," & _
					AddParameter(objSendToCmd, sParameterString, 3, sDataSourceID) & "," & _
					AddParameter(objSendToCmd, sParameterString, 4, sName) & "," & _
					AddParameter(objSendToCmd, sParameterString, 5, sFilterType) & "," & _
					AddParameter(objSendToCmd, sParameterString, 6, sFilterDescription) & "," & _
					AddParameter(objSendToCmd, sParameterString, 7, sFilterDescriptionTextOnly) & ")"
					objSendToCmd.ExecuteNonQuery()
					objSendToCmd.Parameters.Clear()

					UpdateDateTimeField(objSendToCmd, sParameterString, "Filter", "LastSavedDate", "FilterID='" & sReportFilterID & "'", dtLastSavedDate)

					' The WHERE clause is written after the insert with its own parameter. The
					' parameter is named with the bare marker and sized 65535 for long text.
					objSendToCmd.CommandText = "UPDATE Filter SET WHEREClause = " & sParameterString & " WHERE FilterID = '" & sReportFilterID & "'"
					objParam = objSendToCmd.CreateParameter
					objParam.ParameterName = sParameterString
					objParam.Direction = ParameterDirection.Input
					objParam.Size = 65535
					objParam.Value = sWhereClause
					' Clearing happens after the parameter is built, so the update runs with
					' exactly one parameter.
					objSendToCmd.Parameters.Clear()
					objSendToCmd.Parameters.Add(objParam)
					objSendToCmd.ExecuteNonQuery()

				End If


				If sSendToType = "R" Then

					' Copy the ReportDetail records
					objSendToCmd.Parameters.Clear()
					' Each source detail row is copied with its column number, name, ordering,
					' grouping and total unchanged, and only the ReportID is replaced by the new
					' GUID.
					objSendToCmd.CommandText = "SELECT * FROM ReportDetail WHERE ReportID = " & AddParameter(objSendToCmd, sParameterString, 1, sSendToID)
					objSendToReader = objSendToCmd.ExecuteReader()
					Do While objSendToReader.Read
						iColumnNumber = objSendToReader("ColumnNumber")
						sColumnName = objSendToReader("ColumnName")
						sORDERBYDirection = objSendToReader("OrderBy")
						sGROUPBYType = objSendToReader("GroupBy")
						sTotal = objSendToReader("Total")

						' Parameters on the second command are cleared for every row, because
						' AddParameter only appends and values from the previous row would
						' otherwise stay.
						objSendToCmd2.Parameters.Clear()
						objSendToCmd2.CommandText = "INSERT INTO ReportDetail " & _
						"(ReportID,ColumnNumber,ColumnName,OrderBy,GroupBy,Total) " & _
						"VALUES (" & AddParameter(objSendToCmd2, sParameterString, 1, sReportFilterID) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 2, iColumnNumber) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 3, sColumnName) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 4, sORDERBYDirection) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 5, sGROUPBYType) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 6, sTotal) & ")"
						objSendToCmd2.ExecuteNonQuery()
					Loop
					objSendToReader.Close()
				Else

					' Copy the FilterDetail records
					objSendToCmd.Parameters.Clear()
					' Filter conditions are copied the same way, keeping FilterNumber so the
					' conjunction and operator order of the source filter is preserved in the
					' copy.
					objSendToCmd.CommandText = "SELECT * FROM FilterDetail WHERE FilterID = " & AddParameter(objSendToCmd, sParameterString, 1, sSendToID)
					objSendToReader = objSendToCmd.ExecuteReader()

					Do While objSendToReader.Read
						iFilterNumber = objSendToReader("FilterNumber")
						sConjunction = objSendToReader("Conjunction")
						sColumnName = objSendToReader("ColumnName")
						sOperator = objSendToReader("Operator")
						sParameters = objSendToReader("Parameters")

						objSendToCmd2.Parameters.Clear()
						objSendToCmd2.CommandText = "INSERT INTO FilterDetail " & _
						"(FilterID,FilterNumber,Conjunction,ColumnName,Operator,Parameters) " & _
						"VALUES (" & AddParameter(objSendToCmd2, sParameterString, 1, sReportFilterID) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 2, iFilterNumber) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 3, sConjunction) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 4, sColumnName) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 5, sOperator) & "," & _
						AddParameter(objSendToCmd2, sParameterString, 6, sParameters) & ")"
						objSendToCmd2.ExecuteNonQuery()
					Loop
					objSendToReader.Close()

				End If

				' Both connections are closed only after the last reader is closed, since the
				' detail loop depended on both being open.
				objSendToConn.Close()
				objSendToConn.Dispose()
				objSendToCmd.Dispose()
				objSendToReader = Nothing
				objSendToConn2.Close()
				objSendToConn2.Dispose()
				objSendToCmd2.Dispose()

				If sSendToType = "R" Then
					' The message uses the posted original name, not the name read from the
					' database. Every user-supplied value is HTML-encoded before output.
					Response.Write("<BR><BR><FONT SIZE=2>The Report <B>'" & Server.HtmlEncode(sOriginalName) & "'</B> has been sent to user <B>" & Server.HtmlEncode(sSendToUserID) & "</B> with the name <B>'" & Server.HtmlEncode(sName) & "'</B>.</FONT>" & vbCrLf)
				Else
					Response.Write("<BR><BR><FONT SIZE=2>The Filter <B>'" & Server.HtmlEncode(sOriginalName) & "'</B> has been sent to user <B>" & Server.HtmlEncode(sSendToUserID) & "</B> with the name <B>'" & Server.HtmlEncode(sName) & "'</B>.</FONT>" & vbCrLf)
				End If
			Else
				' When the target user may not use the data source, nothing is read or written
				' beyond the lookups above.
				If sSendToType = "R" Then
					Response.Write("<BR><BR><FONT SIZE=2>The user <B>" & Server.HtmlEncode(sSendToUserID) & "</B> is not authorized to access the Data Source <B>" & Server.HtmlEncode(sDataSourceName) & "</B>.<BR><BR>The Report was not sent.</FONT>")
				Else
					Response.Write("<BR><BR><FONT SIZE=2>The user <B>" & Server.HtmlEncode(sSendToUserID) & "</B> is not authorized to access the Data Source <B>" & Server.HtmlEncode(sDataSourceName) & "</B>.<BR><BR>The Filter was not sent.</FONT>")
				End If
				objSendToConn.Close()
				objSendToConn.Dispose()
				objSendToCmd.Dispose()
				objSendToReader = Nothing
				objSendToConn2.Close()
				objSendToConn2.Dispose()
				objSendToCmd2.Dispose()
			End If

		Catch

			' The error number, line and description are stored in the session for
			' DisplayError.aspx. Response.Clear drops whatever part of the page was already
			' written.
			Session("Err.Number") = Err.Number()
			Session("Err.Erl") = Err.Erl()
			Session("Err.Description") = Err.Description()
			Response.Clear()
			Server.Execute("DisplayError.aspx")

		End Try

	End Sub

	Private Function AddParameter(ByVal objCmd As IDbCommand, ByVal sMarker As String, ByVal iIndex As Integer, ByVal oValue As Object) As String
		Dim objParameter As IDbDataParameter = objCmd.CreateParameter()
		Dim sPlaceholder As String = sMarker
		If sMarker <> "?" Then sPlaceholder = sMarker & iIndex
		If oValue Is Nothing Then oValue = ""
		objParameter.ParameterName = sPlaceholder
		objParameter.Direction = ParameterDirection.Input
		objParameter.Value = oValue
		objCmd.Parameters.Add(objParameter)
		Return sPlaceholder
	End Function

End Class
