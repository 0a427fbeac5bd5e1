Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic

''' <summary>
''' Page with a single entry point, Main, that either renders the change-password form or, on a
''' post, checks the typed old password against the stored value and writes a newly encrypted one.
''' </summary>
Public Class ChangePassword
   Inherits System.Web.UI.Page

   Public Sub Main()

      Dim sOldPassword As String
      Dim sNewPassword As String
      Dim byteNewPassword As Byte()

      Dim sParameterString As String

      Dim oDBCommand As IDbCommand
      Dim oDBConnection As IDBConnection
      Dim oDataReader As IDataReader
      Dim oParameter As Object

      Dim iCounter As Integer

      Try
         ' A missing session key compares equal to "" under VB's late-bound Object comparison, so
         ' a session with no login also lands on Logon.aspx, which is executed in place of this
         ' page's output.
         If Session("User.UserID") = "" Then
            Response.Clear()
            Server.Execute("Logon.aspx")
         Else

            ' VB's And binds tighter than Or, so this reads (both fields empty) Or Invalid=True. A
            ' first visit shows the form. So does the re-execution after a failed check below,
            ' even though the posted fields are still filled.
            If Request.Form("OldPassword") = "" And _
               Request.Form("NewPassword") = "" Or _
               Request.QueryString("Invalid") = "True" Then

               WriteMainMenu(Request, Response, Session)
               Response.Write("<FORM NAME=frm METHOD=POST ACTION='ChangePassword.aspx'>" & vbCrLf)
               Response.Write("<TABLE WIDTH='100%'>" & vbCrLf)
               Response.Write("<TR HEIGHT=600 VALIGN=TOP>" & vbCrLf)
               Response.Write("<TD WIDTH=100% ALIGN=CENTER VALIGN=TOP>" & vbCrLf)
               Response.Write("<FONT SIZE=+1>" & vbCrLf)
               Response.Write("<BR><BR>" & vbCrLf)
               Response.Write("<IMG SRC='ezWebReports Logo.gif' BORDER=0>")
               Response.Write("<BR><BR>" & vbCrLf)

               If Request.QueryString("Invalid") = "True" Then
                  Response.Write("*** Incorrect Old Password ***<BR><BR>")
               End If

               If Session("User.PasswordExpired") = True Then
                  Response.Write("*** Your Password Has Expired ***<BR><BR>")
               End If

               Response.Write("<B>Change Password</B></FONT><BR><BR><BR>" & vbCrLf)
               Response.Write("<TABLE>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD WIDTH=100><B>Old Password:</B></TD>" & vbCrLf)
               Response.Write("<TD WIDTH=150><INPUT TYPE=PASSWORD NAME=OldPassword STYLE='width:150px'></TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD COLSPAN=2>&nbsp;</TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD WIDTH=100><B>New Password:</B></TD>" & vbCrLf)
               Response.Write("<TD WIDTH=150><INPUT TYPE=PASSWORD NAME=NewPassword STYLE='width:150px'></TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD COLSPAN=2>&nbsp;</TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD WIDTH=100><B>Confirm New Password:</B></TD>" & vbCrLf)
               Response.Write("<TD WIDTH=150><INPUT TYPE=PASSWORD NAME=ConfirmNewPassword STYLE='width:150px'></TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD COLSPAN=2>&nbsp;</TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               ' Carries the HTML-encoded Expired query value into the POST as a hidden field.
               Response.Write("<TD COLSPAN=2>&nbsp;<INPUT TYPE=HIDDEN NAME=Expired VALUE='" & Server.HtmlEncode(Request.QueryString("Expired")) & "'></TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)

               Response.Write("<TR>" & vbCrLf)
               ' ActionButtonStatus is written raw inside the INPUT tag, so it has to hold
               ' attribute text or be empty.
               Response.Write("<TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button VALUE='Change Password' OnClick='submitForm();'" & Session("ActionButtonStatus") & "></TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)
               Response.Write("</TABLE>" & vbCrLf)
               Response.Write("</FONT>" & vbCrLf)
               Response.Write("</TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)
               Response.Write("</TABLE>" & vbCrLf)
               Response.Write("</FORM>" & vbCrLf)

            Else

               ' GetDataObjects hands back, through its arguments, a connection and command for
               ' the configured provider plus the parameter marker text used in the SQL below.
               GetDataObjects(ApplicationDataProviderName, _
                           oDBConnection, _
                           oDBCommand, _
                           sParameterString)

               oDBConnection.ConnectionString = ApplicationConnectionString
               oDBConnection.Open()
               oDBCommand.Connection = oDBConnection

               ' AddSQLParameter's return value is concatenated straight into the SQL after
               ' "UserID =".
               oDBCommand.CommandText = "SELECT UserID,Password FROM Users" & _
                                         " WHERE UserID = " & AddSQLParameter(oDBCommand, sParameterString, LCase(Session("User.UserID")))

               oDataReader = oDBCommand.ExecuteReader

               ' The Boolean result is not checked. With no matching row, reading Password throws,
               ' and the Catch sends the user to DisplayError.aspx.
               oDataReader.Read()

               ' A NULL password becomes "", so DecryptData always receives a String.
               If IsDBNull(oDataReader("Password")) = True Then
                  sOldPassword = ""
               Else
                  sOldPassword = oDataReader("Password")
               End If

               ' The typed old password is tested by decrypting the stored value with it. Only the
               ' exact text "Invalid Key!" counts as a mismatch; any other result lets the change
               ' go ahead.
               If DecryptData(sOldPassword, Request.Form("OldPassword")) <> "Invalid Key!" Then

                  ' The reader has to be closed before the same command and connection can run the
                  ' UPDATE.
                  oDataReader.Close()

                  ' The SQL deliberately stops at "UserID = ". The user ID marker is appended only
                  ' after the password parameter has been added.
                  oDBCommand.CommandText = "UPDATE Users SET Password = " & sParameterString & " WHERE UserID = "
                  oParameter = oDBCommand.CreateParameter()
                  oParameter.ParameterName = sParameterString

                  ' The three providers named here get the encrypted bytes as an ANSI string of
                  ' size 255, one Chr per byte (bytes 72,105 become "Hi"). Every other provider
                  ' stores the byte array as Binary.
                  Select Case LCase(ApplicationDataProviderName)
                     Case "system.data.oledb", "oracle.dataaccess", "microsoft.data.odbc"
                        oParameter.DbType = DbType.AnsiString
                        oParameter.Size = 255
                        ' The typed new password goes in EncryptData's second argument, the same
                        ' position DecryptData's check above uses for the typed old password.
                        byteNewPassword = EncryptData(GenerateRandomString(), Request.Form("NewPassword"))
                        sNewPassword = ""
                        For iCounter = 0 To byteNewPassword.Length() - 1
                           sNewPassword = sNewPassword & Chr(byteNewPassword(iCounter))
                        Next
                        oParameter.Value = sNewPassword
                     Case Else
                        oParameter.DbType = DbType.Binary
                        oParameter.Value = EncryptData(GenerateRandomString(), Request.Form("NewPassword"))
                  End Select

                  oParameter.Direction = ParameterDirection.Input
                  ' Clearing drops the parameter left over from the SELECT. The password parameter
                  ' is then added before the user ID one, matching their order in the SQL, which
                  ' matters for providers that bind markers by position.
                  oDBCommand.Parameters.Clear()
                  oDBCommand.Parameters.Add(oParameter)
                  oDBCommand.CommandText &= AddSQLParameter(oDBCommand, sParameterString, Session("User.UserID"))
                  oDBCommand.ExecuteNonQuery()
                  ' Stamps PasswordChangeDate with the current time for this user, using the same
                  ' command and marker.
                  UpdateDateTimeField(oDBCommand, sParameterString, "Users", "PasswordChangeDate", "UserID=", Now(), Session("User.UserID"))

                  oDBConnection.Close()
                  oDBCommand.Dispose()
                  oParameter = Nothing
                  oDBConnection.Dispose()
                  ' A successful change clears the expiry flag and marks the session logged in
                  ' before Main.aspx is executed with PasswordChanged=True.
                  Session("User.PasswordExpired") = False
                  Session("User.LoggedIn") = True
                  Response.Clear()
                  Server.Execute("Main.aspx?PasswordChanged=True")
               Else
                  oDataReader.Close()
                  oDBConnection.Close()
                  oDataReader = Nothing
                  oDBCommand.Dispose()
                  oDBConnection.Dispose()
                  Response.Clear()
                  ' Re-executes this page with Invalid=True, which takes the form branch and shows
                  ' the incorrect-old-password line.
                  Server.Execute("ChangePassword.aspx?Invalid=True")
               End If

               oDBConnection.Close()
               oDataReader = Nothing
               oDBCommand.Dispose()
               oDBConnection.Dispose()

            End If
         End If
      Catch oException As Exception
         ' The error number, line and description are kept in the session, and the buffered output
         ' is cleared before DisplayError.aspx runs.
         Session("Err.Number") = Err.Number
         Session("Err.Erl") = Err.Erl
         Session("Err.Description") = Err.Description
         Response.Clear()
         Server.Execute("DisplayError.aspx")
      End Try

   End Sub

End Class
