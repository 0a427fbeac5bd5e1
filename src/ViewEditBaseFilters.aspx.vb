Imports System.Data

Public Class ViewEditBaseFilters
	Inherits System.Web.UI.Page

	''' <summary>
	''' Only administrators can use this page. For the user given in the query string, it lists each
	''' data source that user may use, together with the description of that user's base filter
	''' ('B') on it, and writes the descriptions into a client-side array.
	''' </summary>
	Public Sub Main()

		Dim sUserID As String
		Dim sName As String
		Dim sAccessAllDataSources As String
		Dim iCnt As Integer
		Dim sFilterDescription() As String
		Dim objDBCmd As IDbCommand
		Dim objDBCn As IDbConnection
		Dim objReader As IDataReader
		Dim sParamMarker As String

		Try
			If Session("User.UserID") = "" Then
				Response.Clear()
				Server.Execute("Logon.aspx")
				Exit Sub
			End If

			' Non-administrators get only a message. The cleanup below still runs, with objDBCn
			' left as Nothing.
			If Session("User.SecurityLevel") <> "A" Then
				Response.Write("<BR><BR><B>You do not have permissions to access this page.</B>")
			Else

				sUserID = Request.QueryString("UserID")

				WriteMainMenu(Request, Response, Session)

				Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
				Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)

				Response.Write("<TR>" & vbCrLf)
				Response.Write("<TD CLASS=Header>VIEW/EDIT BASE FILTERS</TD>" & vbCrLf)
				Response.Write("</TR>" & vbCrLf)
				Response.Write("</TABLE>" & vbCrLf)
				Response.Write("<BR>" & vbCrLf)

				sParamMarker = "?"
				GetDataObjects(ApplicationDataProviderName, objDBCn, objDBCmd, sParamMarker)
				objDBCn.ConnectionString = ApplicationConnectionString
				objDBCn.Open()
				objDBCmd.Connection = objDBCn

				objDBCmd.Parameters.Clear()
				objDBCmd.CommandText = "SELECT Name,AccessAllDataSources FROM Users WHERE UserID=" & AddParameter(objDBCmd, sParamMarker, 1, sUserID)
				objReader = objDBCmd.ExecuteReader()
				' The Read result is not checked, so an unknown UserID fails at the field access
				' and reaches the error page.
				objReader.Read()
				sName = objReader("Name")
				sAccessAllDataSources = objReader("AccessAllDataSources")
				objReader.Close()

				objDBCmd.Parameters.Clear()
				' With "Y", every data source is listed. Otherwise only those linked to the user
				' in UserDataSource are listed. In both cases a LEFT JOIN keeps data sources that
				' have no base filter, and their description comes back as null.
				If sAccessAllDataSources = "Y" Then
					objDBCmd.CommandText = "SELECT ds.DataSourceID,ds.DataSourceName,f.FilterDescription " & _
						"FROM DataSource ds " & _
						"LEFT JOIN Filter f ON (f.DataSourceID = ds.DataSourceID AND f.UserID=" & AddParameter(objDBCmd, sParamMarker, 1, sUserID) & " AND f.FilterType='B') " & _
						"ORDER BY DataSourceName"
				Else
					' The user ID is added twice because the positional "?" placeholders appear
					' twice. The first parameter feeds the join and the second feeds the WHERE
					' clause.
					objDBCmd.CommandText = "SELECT uds.DataSourceID,ds.DataSourceName,f.FilterDescription " & _
						"FROM UserDataSource uds " & _
						"INNER JOIN DataSource ds ON ds.DataSourceID = uds.DataSourceID " & _
						"LEFT JOIN Filter f ON (f.DataSourceID = uds.DataSourceID AND f.FilterType='B' AND f.UserID=" & AddParameter(objDBCmd, sParamMarker, 1, sUserID) & ") " & _
						"WHERE uds.UserID=" & AddParameter(objDBCmd, sParamMarker, 2, sUserID) & " " & _
						"ORDER BY ds.DataSourceName"
				End If
				objReader = objDBCmd.ExecuteReader()

				Response.Write("<B>Selected User: &nbsp;" & Server.HtmlEncode(sName) & " (" & Server.HtmlEncode(sUserID) & ")</B>")

				Response.Write("<BR><BR>")

				Response.Write("<FORM NAME=frm>" & vbCrLf)
				Response.Write("<TABLE BORDER=0 CELLSPACING=0>" & vbCrLf)

				Response.Write("<TR><TD CLASS=WhiteFontNavyBG WIDTH=500 ALIGN=LEFT>&nbsp;<B>Allowed Data Sources:</B></TD><TD WIDTH=20>&nbsp;</TD><TD WIDTH=300>&nbsp;</TD></TR>" & vbCrLf)

				Response.Write("<TR><TD><SELECT NAME=DataSourceList SIZE=20 STYLE='width:500px' onChange=showFilterDescription()>" & vbCrLf)
				iCnt = 1
				Do While objReader.Read
					' The array grows by one for each row, so description index iCnt - 1 matches
					' the position of the option written in the same pass. The first option is
					' pre-selected.
					ReDim Preserve sFilterDescription(iCnt - 1)
					If IsDBNull(objReader("FilterDescription")) Then
						sFilterDescription(iCnt - 1) = ""
					Else
						sFilterDescription(iCnt - 1) = objReader("FilterDescription")
					End If

					Response.Write("<OPTION VALUE=" & objReader("DataSourceID"))
					If iCnt = 1 Then
						Response.Write(" SELECTED")
					End If
					Response.Write(">" & Server.HtmlEncode(objReader("DataSourceName")))
					Response.Write("</OPTION>")
					iCnt = iCnt + 1
				Loop
				Response.Write("</SELECT></TD><TD>&nbsp;</TD><TD STYLE='vertical-align:top;width:300' ID='FilterDescriptionTD'></TR>" & vbCrLf)
				' The value sits inside single quotes, so apostrophes are also replaced with their
				' character reference after HTML encoding.
				Response.Write("<TR><TD><INPUT TYPE=HIDDEN NAME=UserID VALUE='" & Replace(Server.HtmlEncode(sUserID), "'", "&#39;") & "'></TD></TR>" & vbCrLf)
				Response.Write("<TR><TD>&nbsp;</TD></TR>" & vbCrLf)
				Response.Write("<TR><TD ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button VALUE='Edit Base Filter' onClick=JavaScript:editBaseFilter()></TD></TR>" & vbCrLf)
				Response.Write("</TABLE>" & vbCrLf)
				Response.Write("</FORM>" & vbCrLf)

				Response.Write("<SCRIPT LANGUAGE='JavaScript'>" & vbCrLf)

				Response.Write("var filterDescription = new Array();" & vbCrLf)
				' The array is Nothing when the query returned no rows. In that case the client
				' array is left empty.
				If Not sFilterDescription Is Nothing Then
					For iCnt = 0 To UBound(sFilterDescription)
						Response.Write("filterDescription[" & iCnt & "] = '" & MakeJSText(sFilterDescription(iCnt)) & "';" & vbCrLf)
					Next
				End If

				Response.Write("</SCRIPT>" & vbCrLf)

				objReader.Close()
			End If

			' Only the connection is closed explicitly. The command and reader references are
			' simply released.
			If Not objDBCn Is Nothing Then objDBCn.Close()
			objDBCn = Nothing
			objDBCmd = Nothing
			objReader = Nothing

		Catch

			Session("Err.Number") = Err.Number()
			Session("Err.Erl") = Err.Erl()
			Session("Err.Description") = Err.Description()
			Response.Clear()
			Server.Execute("DisplayError.aspx")

		End Try

	End Sub

	''' <summary>
	''' Same helper as on the send page: "?" is returned unchanged, any other marker gets the index
	''' appended, and Nothing is stored as an empty string.
	''' </summary>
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
