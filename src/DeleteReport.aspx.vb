Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports System.Text

''' <summary>
''' Deletes a report owned by the current user, detaches any drill-downs that point to it, and
''' replies with a page whose onLoad passes the result message to the parent window's
''' showMessageBox.
''' </summary>
Public Class DeleteReport
   Inherits System.Web.UI.Page

   Public Sub Main()

      Dim oDBCommand As IDbCommand
      Dim oDBConnection As IDBConnection

      Dim oDataReader As IDataReader

      Dim sDataSourceID As String
      Dim sReportID As String
      Dim sReportName As String
      Dim sMessage As String
      Dim sMarker As String

      Dim sbSQL As New StringBuilder("")

      If Session("User.UserID") = "" Then
         Response.Clear()
         Server.Execute("Logon.aspx")
      Else
         Try
            GetDataObjects(ApplicationDataProviderName, _
                           oDBConnection, _
                           oDBCommand, _
                           sMarker)

            oDBConnection.ConnectionString = ApplicationConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection

            ' The report ID arrives in the POST. Its single quotes are doubled wherever it is put
            ' into SQL.
            sReportID = Request.Form("ReportID")

            sbSQL.Remove(0, sbSQL.Length)
            ' Filtering on UserID as well as ReportID makes another user's report read as not
            ' found.
            sbSQL.Append("SELECT ReportName,DataSourceID FROM Report" & _
                         " WHERE UserID=" & AddSQLParameter(oDBCommand, sMarker, Session("User.UserID")) & _
                         " AND ReportID='" & Replace(sReportID, "'", "''") & "'")

            oDBCommand.CommandText = sbSQL.ToString()

            oDataReader = oDBCommand.ExecuteReader()

            If oDataReader.Read() Then

               sReportName = oDataReader("ReportName")
               sDataSourceID = oDataReader("DataSourceID")
               oDataReader.Close()
               ' The user ID parameter is removed because the statements that follow use only
               ' literals.
               oDBCommand.Parameters.Clear()

               'Delete any detail.
               sbSQL.Remove(0, sbSQL.Length)
               ' The ReportDetail rows are deleted before the Report row they belong to.
               sbSQL.Append("DELETE FROM ReportDetail WHERE ReportID='" & Replace(sReportID, "'", "''") & "'")
               oDBCommand.CommandText = sbSQL.ToString()
               oDBCommand.ExecuteNonQuery()

               'Delete the Report.
               sbSQL.Remove(0, sbSQL.Length)
               sbSQL.Append("DELETE FROM Report WHERE ReportID='" & Replace(sReportID, "'", "''") & "'")
               oDBCommand.CommandText = sbSQL.ToString()
               oDBCommand.ExecuteNonQuery()

               'If any Reports drill down to the report we are deleting, then reset their DrillDownToID to "NA"
               sbSQL.Remove(0, sbSQL.Length)
               ' Any remaining report whose DrillDownToID held the deleted ID is reset to 'NA'.
               ' For example, if report B drilled down to A, deleting A leaves B with
               ' DrillDownToID 'NA'.
               sbSQL.Append("UPDATE Report SET DrillDownToID = 'NA' WHERE DrillDownToID='" & Replace(sReportID, "'", "''") & "'")
               oDBCommand.CommandText = sbSQL.ToString()
               oDBCommand.ExecuteNonQuery()

               sMessage = "The Report <B>" & Server.HtmlEncode(sReportName) & "</B> has been deleted."
            Else
               ' When the report is not found, only the message is set and no statement runs.
               sMessage = "The Report was not deleted because it could not be found."
            End If

            ' Runs for both branches, so the connection is closed whether or not the report
            ' existed.
            oDBConnection.Close()
            oDataReader = Nothing
            oDBCommand.Dispose()
            oDBConnection.Dispose()

         Catch
            ' An error anywhere in the Try, including the connect, ends in this message, and the
            ' reply page is still written.
            sMessage = "An error occurred when deleting the Report.  Please try again."
         End Try

         ' LastReportID is cleared whatever the outcome. LastDataSourceID gets the report's data
         ' source, or Nothing if the row was never read.
         Session("LastDataSourceID") = sDataSourceID
         Session("LastReportID") = ""
         Response.Write("<HTML>" & vbCrLf)
         Response.Write("<HEAD>" & vbCrLf)
         Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbCrLf)
         Response.Write("function callParent()" & vbCrLf)
         Response.Write("{" & vbCrLf)
         ' The second argument tags the call as "DeleteReport;" followed by the ID, escaped
         ' through MakeJSText in the same way as the message.
         Response.Write("window.parent.showMessageBox('" & MakeJSText(sMessage) & "','DeleteReport;" & MakeJSText(sReportID) & "',true)" & vbCrLf)
         Response.Write("}" & vbCrLf)
         Response.Write("</SCRIPT>" & vbCrLf)
         Response.Write("</HEAD>" & vbCrLf)
         Response.Write("<BODY onLoad=callParent()>" & vbCrLf)
         Response.Write("</BODY>" & vbCrLf)
         Response.Write("</HTML>" & vbCrLf)

      End If

   End Sub

End Class
