Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic

''' <summary>
''' Admin-only page that deletes one user, chosen by the UserID query value, together with their
''' filters, reports, detail rows and data source links, then reports the outcome as HTML.
''' </summary>
Public Class DeleteUser
   Inherits System.Web.UI.Page

   Public Sub Main()

      Dim sUserID As String
      Dim sName As String
      Dim sFilterID As String
      Dim sReportID As String

      Dim oDBCommand As IDbCommand
      Dim oDBConnection As IDBConnection
      Dim oDataReader As IDataReader

      Dim oDBCommand1 As IDbCommand
      Dim oDBConnection1 As IDBConnection

      Try

         If Session("User.UserID") = "" Then
            Response.Clear()
            Server.Execute("Logon.aspx")
         Else
            ' Only security level "A" passes this check. Others get a message and no delete is
            ' attempted.
            If Session("User.SecurityLevel") <> "A" Then
               Response.Write("<BR><BR><B>You don't have permissions to access this page.</B>")
            Else

               WriteMainMenu(Request, Response, Session)
               Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
               Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
               Response.Write("<TR>" & vbCrLf)
               Response.Write("<TD CLASS=Header>DELETE USER</TD>" & vbCrLf)
               Response.Write("</TR>" & vbCrLf)
               Response.Write("</TABLE>" & vbCrLf)
               Response.Write("<BR>" & vbCrLf)

               GetDataObjects(ApplicationDataProviderName, _
                           oDBConnection, _
                           oDBCommand)

               oDBConnection.ConnectionString = ApplicationConnectionString
               oDBConnection.Open()
               oDBCommand.Connection = oDBConnection

               ' The target ID comes from the query string. Single quotes are doubled in every
               ' literal that uses it.
               sUserID = Request.QueryString("UserID")

               oDBCommand.CommandText = "SELECT UserID,Name FROM Users WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"

               oDataReader = oDBCommand.ExecuteReader

               ' An unknown ID leads to the does-not-exist message with nothing deleted.
               If oDataReader.Read() Then

                  'Get their name
                  sName = oDataReader("Name")
                  ' The reader is closed so the same command can run the Filter query.
                  oDataReader.Close()

                  ' A separate connection runs the per-item DELETEs while the first connection is
                  ' still reading Filter or Report IDs.
                  GetDataObjects(ApplicationDataProviderName, _
                              oDBConnection1, _
                              oDBCommand1)

                  oDBConnection1.ConnectionString = ApplicationConnectionString
                  oDBConnection1.Open()
                  oDBCommand1.Connection = oDBConnection1


                  'Get all Filters attached to User (need to delete FilterDetail records that use the Filters)
                  oDBCommand.CommandText = "SELECT FilterID FROM Filter WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"
                  oDataReader = oDBCommand.ExecuteReader
                  ' Issues one FilterDetail DELETE per filter the user owns. The IDs read back are
                  ' placed in the SQL unchanged.
                  While oDataReader.Read()
                     sFilterID = oDataReader("FilterID")
                     'Delete the Records from FilterDetail
                     oDBCommand1.CommandText = "DELETE FROM FilterDetail WHERE FilterID = '" & sFilterID & "'"
                     oDBCommand1.ExecuteNonQuery()
                  End While
                  oDataReader.Close()

                  'Delete from Filter Table
                  oDBCommand.CommandText = "DELETE FROM Filter WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"
                  ' The user's Filter rows go only after their FilterDetail rows are gone.
                  oDBCommand.ExecuteNonQuery()

                  'Get all Reports attached to User (need to delete ReportDetail records that use the Reports)
                  oDBCommand.CommandText = "SELECT ReportID FROM Report WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"
                  oDataReader = oDBCommand.ExecuteReader
                  ' Reports follow the same order: first the ReportDetail rows for each report,
                  ' then the Report rows.
                  While oDataReader.Read()
                     sReportID = oDataReader("ReportID")
                     'Delete the Records from ReportDetail
                     oDBCommand1.CommandText = "DELETE FROM ReportDetail WHERE ReportID = '" & sReportID & "'"
                     oDBCommand1.ExecuteNonQuery()
                  End While
                  oDataReader.Close()

                  'Delete from Report Table
                  oDBCommand.CommandText = "DELETE FROM Report WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"
                  oDBCommand.ExecuteNonQuery()

                  ' The second connection is released once both reader loops have finished.
                  oDBConnection1.Close()
                  oDBCommand1.Dispose()
                  oDBConnection1.Dispose()

                  'Delete the User from UserDataSource Table
                  oDBCommand.CommandText = "DELETE FROM UserDataSource WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"
                  ' The UserDataSource links and then the Users row go last, after everything the
                  ' user owned. There is no transaction, so a failure midway keeps whatever was
                  ' already deleted.
                  oDBCommand.ExecuteNonQuery()
                  'Delete the User from Users Table
                  oDBCommand.CommandText = "DELETE FROM Users WHERE UserID = '" & Replace(sUserID, "'", "''") & "'"
                  oDBCommand.ExecuteNonQuery()

                  ' Both the stored name and the requested ID are HTML-encoded before being
                  ' written.
                  Response.Write("<BR><B>User '" & Server.HtmlEncode(sName) & "' (" & Server.HtmlEncode(sUserID) & ") has been deleted.</B>")
                  Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Return to View/Edit Users' ONCLICK=JavaScript:document.location.href='ViewEditUsers.aspx';>")

               Else

                  Response.Write("<BR><B>User ID '" & Server.HtmlEncode(sUserID) & "' does not exist.</B>")
                  Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Return to View/Edit Users' ONCLICK=JavaScript:document.location.href='ViewEditUsers.aspx';>")

               End If

               oDBConnection.Close()
               oDBCommand.Dispose()
               oDBConnection.Dispose()

            End If
         End If
      Catch oException As Exception
         Session("Err.Number") = Err.Number
         Session("Err.Erl") = Err.Erl
         Session("Err.Description") = Err.Description
         ' Either connection may still be Nothing if the error came before it was created, which
         ' is why each one is checked before Close.
         If Not oDBConnection Is Nothing Then oDBConnection.Close()
         If Not oDBConnection1 Is Nothing Then oDBConnection1.Close()
         Response.Clear()
         Server.Execute("DisplayError.aspx")
      End Try

   End Sub

End Class
