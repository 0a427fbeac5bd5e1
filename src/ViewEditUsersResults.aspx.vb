Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb

Public Class ViewEditUsersResults
	Inherits System.Web.UI.Page
	
	''' <summary>
	''' Doubles each single quote so a value fits in a single-quoted SQL literal; Nothing is
	''' returned as is.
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
               Dim AllDataSources As String
               Dim ActiveAccount As String
			Dim i As Integer
               Dim DataSources() As String
               Dim Parameter As Object
               Dim PasswordParam As String


               If Session("User.UserID") = "" Then
                   Response.Clear()
                   Server.Execute("Logon.aspx")
               ElseIf Session("User.SecurityLevel") <> "A" Then
                   Response.Write("<BR><BR><B>You don't have permissions to access this page.</B>")
               Else
                   Call writeMainMenu(Request, Response, Session)
                   Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
                   Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
                   Response.Write("<TR>" & vbCrLf)
                   Response.Write("<TD CLASS=Header>VIEW/EDIT USERS</TD>" & vbCrLf)
                   Response.Write("</TR>" & vbCrLf)
                   Response.Write("</TABLE>" & vbCrLf)
                   Response.Write("<BR>" & vbCrLf)

                   ' PasswordParam is filled in here and used later as both the placeholder in the
                   ' password UPDATE and the parameter's name.
                   GetDataObjects(ApplicationDataProviderName, DBConn, DBCommand, PasswordParam)
                   DBConn.ConnectionString = ApplicationConnectionString
                   DBConn.Open()
                   DBCommand.Connection = DBConn
                   ' The current name is read so the confirmation message can still show it when
                   ' no new name is entered.
                   DBCommand.CommandText = "SELECT UserID,Name FROM Users WHERE UserID = '" & QuoteSql(Request.Form("UserID")) & "'"
                   DR = DBCommand.ExecuteReader
                   DR.Read()
                   Dim oldName As String = DR.Item("Name")
                   DR.Close()

                   Dim newName As String = Request.Form("NewName")
                   Dim newSecurityLevel As String = Request.Form("SecurityLevel")

                   ' An unchecked checkbox is not posted at all, so an empty value means "N".
                   If Request.Form("Active") = "" Then ActiveAccount = "N" Else ActiveAccount = "Y"
                   If Request.Form("AccessAllDataSources") = "" Then AllDataSources = "N" Else AllDataSources = "Y"
                   ' A blank or all-space name leaves the stored Name untouched and updates only
                   ' the other fields.
                   If Trim(newName) = "" Then
                       DBCommand.CommandText = "UPDATE Users SET SecurityLevel = '" & QuoteSql(newSecurityLevel) & "',Active='" & ActiveAccount & "',AccessAllDataSources='" & AllDataSources & "' WHERE UserID = '" & QuoteSql(Request.Form("UserID")) & "'"
                   Else
                       DBCommand.CommandText = "UPDATE Users SET Name = '" & QuoteSql(newName) & "',SecurityLevel = '" & QuoteSql(newSecurityLevel) & "',Active='" & ActiveAccount & "',AccessAllDataSources='" & AllDataSources & "' WHERE UserID = '" & QuoteSql(Request.Form("UserID")) & "'"
                   End If
                   DBCommand.ExecuteNonQuery()
                   ' The password is rewritten only when a new one was typed.
                   If Request.Form("NewPassword") <> "" Then
                       DBCommand.CommandText = "UPDATE Users SET Password = " & PasswordParam & " WHERE UserID = '" & QuoteSql(Request.Form("UserID")) & "'"
                       Parameter = DBCommand.CreateParameter
                       With Parameter
                           .ParameterName = PasswordParam
                           ' The provider name is compared in lower case. These three providers
                           ' receive the encrypted password as text, one character per byte, with
                           ' size 255; every other provider receives the raw bytes as binary.
                           Select Case LCase(ApplicationDataProviderName)
                               Case "system.data.oledb", "oracle.dataaccess", "microsoft.data.odbc"
                                   .DbType = DbType.AnsiString
                                   .Size = 255
                                   Dim encryptedBytes() As Byte = EncryptData(GenerateRandomString, Request.Form("NewPassword"))
                                   Dim encryptedString As String = ""
                                   Dim intByte As Integer
                                   For intByte = 0 To encryptedBytes.Length - 1
                                       ' A 16-byte result, for example, becomes a 16-character
                                       ' string.
                                       encryptedString = encryptedString & Chr(encryptedBytes(intByte))
                                   Next
                                   .Value = encryptedString
                               Case Else
                                   .DbType = DbType.Binary
                                   .Value = EncryptData(GenerateRandomString, Request.Form("NewPassword"))
                           End Select
                           .Direction = ParameterDirection.Input
                       End With
                       ' Clearing first ensures that the password is the only parameter bound to
                       ' this statement.
                       DBCommand.Parameters.Clear()
                       DBCommand.Parameters.Add(Parameter)
                       DBCommand.ExecuteNonQuery()
                       ' Stamps PasswordChangeDate with the current time for this user, passing
                       ' the same command and placeholder name.
                       UpdateDateTimeField(DBCommand, PasswordParam, "Users", "PasswordChangeDate", "UserID='" & QuoteSql(Request.Form("UserID")) & "'", Now)
                   End If

                   ' With access to all sources the per-user rows are simply removed.
                   If AllDataSources = "Y" Then
                       DBCommand.CommandText = "DELETE FROM UserDataSource WHERE UserID='" & QuoteSql(Request.Form("UserID")) & "'"
                       DBCommand.Parameters.Clear()
                       DBCommand.ExecuteNonQuery()
                   Else
                       ' Deleting every row and then inserting the posted ones makes the stored
                       ' list exactly match the selection.
                       DBCommand.CommandText = "DELETE FROM UserDataSource WHERE UserID='" & QuoteSql(Request.Form("UserID")) & "'"
                       DBCommand.ExecuteNonQuery()
                       ' A multi-select posts its chosen values joined by commas, so "3,7" splits
                       ' into two IDs and produces two inserts.
                       DataSources = Split(Request.Form("DataSourceList"), ",")
                       For i = 0 To UBound(DataSources)
                           ' no data source chosen posts nothing, which splits into one empty name
                           If DataSources(i) = "" Then Continue For
                           DBCommand.CommandText = "INSERT INTO UserDataSource (UserID,DataSourceID) VALUES ('" & QuoteSql(Request.Form("UserID")) & "','" & QuoteSql(DataSources(i)) & "')"
                           DBCommand.Parameters.Clear()
                           DBCommand.ExecuteNonQuery()
                       Next i
                   End If
                   ' The connection is closed and both objects disposed before the confirmation is
                   ' written.
                   DBConn.Close()
                   DBCommand.Dispose()
                   DBConn.Dispose()

                   ' The message uses the old name when the name was left unchanged.
                   If Trim(newName) = "" Then
                       Response.Write("<BR><B>User '" & Server.HtmlEncode(oldName) & "' (" & Server.HtmlEncode(Request.Form("UserID")) & ") has been updated.</B>")
                   Else
                       Response.Write("<BR><B>User '" & Server.HtmlEncode(newName) & "' (" & Server.HtmlEncode(Request.Form("UserID")) & ") has been updated.</B>")
                   End If
                   Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Return to View/Edit Users' ONCLICK=JavaScript:document.location.href='ViewEditUsers.aspx';>")
               End If
           Catch
               ' Error details are saved in the session and the partial output cleared, so the
               ' error page is the only thing the browser sees.
               Session("Err.Number") = Err.Number
               Session("Err.Erl") = Err.Erl
               Session("Err.Description") = Err.Description
               Response.Clear()
               Server.Execute("DisplayError.aspx")
           End Try
	End Sub
	
End Class
