Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb

Public Class ViewEditUsers
	Inherits System.Web.UI.Page
	
	''' <summary>
	''' Doubles each single quote so a value can sit inside a single-quoted SQL literal, e.g.
	''' O'Brien becomes O''Brien; Nothing is returned unchanged.
	''' </summary>
	Private Function QuoteSql(ByVal Value As String) As String
		If Value Is Nothing Then Return Value
		Return Replace(Value, "'", "''")
	End Function
	
	Public Sub Main
		Try
			Dim DBCommand As IDbCommand
			Dim DBConn As IDbConnection
			Dim DR As IDataReader
               Dim i, NumSelectedDataSources As Integer
               Dim selectedDataSources() As String
			Dim User_ID As string
			
			' A missing session entry compares equal to "" in Visual Basic, so a visitor who never
			' logged on is sent to the logon page instead.
			If Session("User.UserID")="" Then
				Response.Clear
				Server.Execute( "Logon.aspx" )
			Elseif Session("User.SecurityLevel")<>"A" then 
                Response.write("<BR><BR><B>You do not have permissions to access this page.</B>")
			Else
				Call writeMainMenu(Request,Response,Session)
				Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
				Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
				Response.Write("<TR>" & vbCrLf)
				' The header is singular once a user has been posted from the list.
				If Request.Form("UserID")="" Then Response.Write("<TD CLASS=Header>VIEW/EDIT USERS</TD>" & vbCrLf) Else Response.Write("<TD CLASS=Header>VIEW/EDIT USER</TD>" & vbCrLf)
				Response.Write("</TR>" & vbCrLf)
				Response.Write("</TABLE>" & vbCrLf)
				Response.Write("<BR>" & vbCrLf)
				' GetDataObjects gives back the connection and command that every query below
				' shares; the command is reused for each statement in turn.
				Call GetDataObjects(ApplicationDataProviderName,DBConn,DBCommand,"?")
				DBConn.ConnectionString = ApplicationConnectionString
				DBConn.Open()
				DBCommand.Connection = DBConn
				' With no UserID in either the form or the query string the page shows the pick
				' list; otherwise it shows the edit form for that user.
				If Request.Form("UserID")="" And Request.QueryString("UserID")="" then
					DBCommand.CommandText = "SELECT UserID,Name FROM Users ORDER BY Name"
					DR = DBCommand.ExecuteReader
					Response.Write("<FORM NAME=frm METHOD=POST ACTION='ViewEditUsers.aspx'>" & vbCrLf)
					Response.Write("<TABLE BORDER=0 CELLSPACING=0>" & vbCrLf)
					Response.Write("<TR><TD CLASS=WhiteFontNavyBG WIDTH=500 ALIGN=LEFT>&nbsp;<B>Select a User to View/Edit:</B></TD></TR>" & vbCrLf)
					Response.Write("<TR><TD><SELECT NAME=UserID SIZE=20 STYLE='width:500px'>" & vbCrLf)
					i = 1
					While DR.Read()
						' The ID is HTML-encoded and then its single quotes are turned into &#39;,
						' because the attribute value is wrapped in single quotes.
						Response.Write("<OPTION VALUE='" & Replace(Server.HtmlEncode(DR.Item("UserID")), "'", "&#39;") & "'")
						' Only the first row is preselected, so the form posts a UserID even if
						' the button is clicked without a choice.
						If i=1 Then Response.Write(" SELECTED")
						Response.Write(">" & Server.HtmlEncode(DR.Item("Name")) & " (" & Server.HtmlEncode(DR.Item("UserID")) & ")")
						Response.Write("</OPTION>")
						i = i + 1
					End while
					Response.Write("</SELECT></TD></TR>" & vbCrLf)
					Response.Write("<TR><TD>&nbsp;</TD></TR>" & vbCrLf)
					Response.Write("<TR><TD ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button VALUE='View/Edit User' onClick=document.frm.submit()></TD></TR>" & vbCrLf)
					Response.Write("</TABLE>" & vbCrLf)
					Response.Write("</FORM>" & vbCrLf)
					DR.Close
				Else
					' A posted UserID takes precedence over one in the query string.
					User_ID = Request.Form("UserID")
					If User_ID="" then User_ID = Request.QueryString("UserID")
					Response.Write("<FORM NAME=frm METHOD=POST ACTION='ViewEditUsersResults.aspx'>" & vbCrLf)
					Response.Write("<TABLE BORDER=0 CELLSPACING=0>" & vbCrLf)
					DBCommand.CommandText = "SELECT * FROM Users WHERE UserID = '" & QuoteSql(User_ID) & "'"
					DR = DBCommand.ExecuteReader
					' The result of Read is not checked; if no row matches, reading Item raises an
					' error and the Catch block shows the error page.
					DR.Read()
					Response.Write("<TR><TD STYLE='width:150'>&nbsp;<B>User ID:</B></TD><TD STYLE='width:400'><B>" & Server.HtmlEncode(DR.Item("UserID")) & "</B></TD><TD STYLE='width:100'>&nbsp;</TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Response.Write("<TR><TD>&nbsp;<B>Name:</B></TD><TD><INPUT NAME=NewName STYLE='width:250' MAXLENGTH=50 VALUE='" & Replace(Server.HtmlEncode(DR.Item("Name")), "'", "&#39;") & "'></TD><TD>&nbsp;</TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Dim userActive As String = CStr(DR.Item("Active"))
					Dim userSecurityLevel As String = CStr(DR.Item("SecurityLevel"))
					Dim AccessAllDataSources As String = CStr(DR.Item("AccessAllDataSources"))
					If IsDBNull(DR.Item("LastLogonDate")) Then
						Response.Write("<TR><TD>&nbsp;<B>Last Logon Date:</B></TD><TD>User Has Not Yet Logged On</TD><TD>&nbsp;</TD></TR>")
					Else
						' Writes the date in the application's format followed by a 12-hour time
						' such as 3:05 PM.
						Response.Write("<TR><TD>&nbsp;<B>Last Logon Date:</B></TD><TD>" & Format(DR.Item("LastLogonDate"), FormattingDateFormat) & " " & Format(DR.Item("LastLogonDate"), "h:mm tt") & "</TD><TD>&nbsp;</TD></TR>")
					End if
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Response.Write("<TR><TD>&nbsp;<B>Security Level:</B></TD><TD><SELECT NAME=SecurityLevel STYLE='width:120px'>")
					Response.Write("<OPTION VALUE='U'")
					If userSecurityLevel="U" Then Response.Write(" SELECTED")
					Response.Write(">User</OPTION>")
					Response.Write("<OPTION VALUE='A'")
					If userSecurityLevel="A" Then Response.Write(" SELECTED")
					Response.Write(">Administrator</OPTION>")
					Response.Write("</SELECT></TD><TD>&nbsp;</TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Response.Write("<TR><TD>&nbsp;<B>Active Account?:</B></TD><TD><INPUT TYPE=CheckBox NAME=Active")
                       If userActive = "Y" Then Response.Write(" CHECKED")
					Response.Write("></TD><TD>&nbsp;</TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					' A password box appears only when the application does not use Windows
					' security, and leaving it blank keeps the old password on the results page.
					If ApplicationUsesWindowsSecurity="N" Then
						Response.Write("<TR><TD>&nbsp;<B>New Password:</B></TD><TD><INPUT NAME=NewPassword STYLE='width:150' MAXLENGTH=20></TD><TD>&nbsp;</TD></TR>")
						Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					End if
					Response.Write("<TR><TD>&nbsp;<B>Allowed Data Sources:</B></TD><TD><INPUT TYPE=CHECKBOX NAME=AccessAllDataSources")
					If AccessAllDataSources="Y" Then Response.Write(" CHECKED")
					Response.Write(" onClick=changeAccessAllDataSources()> All Data Sources</TD><TD>&nbsp;</TD></TR>")
					' The reader is closed before the command runs its next query on the same
					' connection.
					DR.Close
					' The user's own data-source list is loaded only when access is not set to all
					' sources.
					If AccessAllDataSources="N" Then
						DBCommand.CommandText = "SELECT DataSourceID FROM UserDataSource WHERE UserID='" & QuoteSql(User_ID) & "'"
						DR = DBCommand.ExecuteReader
						NumSelectedDataSources = 0
						While DR.Read()
							' The array grows by one slot per row; for three rows it ends with
							' indices 0 to 2, the counter reaches 3, and the next step turns it
							' into the last index, 2.
							ReDim Preserve selectedDataSources(NumSelectedDataSources)
							selectedDataSources(NumSelectedDataSources) = DR.Item("DataSourceID")
							NumSelectedDataSources = NumSelectedDataSources + 1
						End While
						' With no rows the counter becomes -1, so the matching loop below runs
						' zero times and the unfilled array is never read.
						NumSelectedDataSources = NumSelectedDataSources - 1
						DR.Close
					End if
					DBCommand.CommandText = "SELECT DataSourceID,DataSourceName FROM DataSource ORDER BY DataSourceName"
					DR = DBCommand.ExecuteReader
                       Response.Write("<TR><TD>&nbsp;</TD><TD><SELECT MULTIPLE SIZE=10 ")
					' A disabled list is not posted by the browser, so the results page receives
					' no data-source IDs in that case.
					If AccessAllDataSources="Y" Then Response.Write("DISABLED ")
					Response.Write("NAME=DataSourceList STYLE='width:400'>")
					Dim j As Integer
					While DR.Read()
						Response.Write("<OPTION VALUE='" & DR.Item("DataSourceID") & "'")
						If AccessAllDataSources="N" Then
							' Each data source is checked against the user's list and marked
							' selected on the first match.
							For j = 0 To NumSelectedDataSources
								If DR.Item("DataSourceID")=selectedDataSources(j) Then
									Response.Write(" SELECTED")
									Exit For
								End if
							Next j
						End if
						Response.Write(">" & Server.HtmlEncode(DR.Item("DataSourceName")))
						Response.Write("</OPTION>" & vbCrLf)
					End While
					DR.Close
					Response.Write("</TD><TD>&nbsp;</TD></TR>")
					Response.Write("<TR><TD>&nbsp;</TD><TD><A HREF=JavaScript:editBaseFilters()><B>[Edit Base Filters for This User]</A></B></TD><TD>&nbsp;</TD></TR>")
					' HtmlEncode also encodes double quotes, so the ID survives inside this
					' double-quoted attribute and is carried to the results page.
					Response.Write("<TR><TD COLSPAN=3>&nbsp;<INPUT TYPE=HIDDEN NAME=UserID VALUE=""" & Server.HtmlEncode(User_ID) & """></TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Response.Write("<TR><TD COLSPAN=3 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=SubmitButton VALUE='Submit Changes' OnClick='submitForm();'> &nbsp;<INPUT TYPE=BUTTON CLASS=Button NAME=ResetButton VALUE='Reset Values' OnClick='document.frm.reset()'></TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Response.Write("<TR><TD COLSPAN=3 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=DeleteUserButton VALUE='Delete User' OnClick='deleteUser();'></TD></TR>")
					Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
					Response.Write("</TABLE></FORM>")
				End If
				DBConn.Close
				DBConn = Nothing
				DBCommand = Nothing
				DR = Nothing
			End if
		Catch
			' The error details go into the session and the partly written page is cleared before
			' the error page is executed.
			Session("Err.Number") = Err.Number
			Session("Err.Erl") = Err.Erl
			Session("Err.Description") = Err.Description
			Response.Clear
			Server.Execute( "DisplayError.aspx" )
		End Try
	End Sub
	
End Class
