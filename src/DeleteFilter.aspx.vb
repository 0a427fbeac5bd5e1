Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports System.Text

''' <summary>
''' Deletes a filter owned by the current user and replies with a page whose onLoad passes the
''' result message to the parent window's showMessageBox.
''' </summary>
Public Class DeleteFilter
   Inherits System.Web.UI.Page

   Public Sub Main()

      Dim oDBCommand As IDbCommand
      Dim oDBConnection As IDbConnection

      Dim oDataReader As IDataReader

      Dim sDataSourceID As String
      Dim sFilterID As String
      Dim sFilterName As String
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

            ' The filter ID arrives in the POST. Its single quotes are doubled before it goes into
            ' each SQL literal.
            sFilterID = Request.Form("FilterID")

            sbSQL.Remove(0, sbSQL.Length)
            ' Matching on both UserID and FilterID means a filter owned by another user is treated
            ' as not found.
            sbSQL.Append("SELECT FilterName,DataSourceID FROM Filter" & _
                         " WHERE UserID=" & AddSQLParameter(oDBCommand, sMarker, Session("User.UserID")) & _
                         " AND FilterID='" & Replace(sFilterID, "'", "''") & "'")

            oDBCommand.CommandText = sbSQL.ToString()

            oDataReader = oDBCommand.ExecuteReader()

            If oDataReader.Read() Then

               sFilterName = oDataReader("FilterName")
               sDataSourceID = oDataReader("DataSourceID")
               oDataReader.Close()
               ' The user ID parameter is dropped because the DELETE statements below carry no
               ' markers.
               oDBCommand.Parameters.Clear()

               'Delete the filter criteria, if any.
               sbSQL.Remove(0, sbSQL.Length)
               ' The criteria rows are deleted before the Filter row itself.
               sbSQL.Append("DELETE FROM FilterDetail WHERE FilterID='" & Replace(sFilterID, "'", "''") & "'")
               oDBCommand.CommandText = sbSQL.ToString()
               oDBCommand.ExecuteNonQuery()

               'Delete the Filter.
               sbSQL.Remove(0, sbSQL.Length)
               sbSQL.Append("DELETE FROM Filter WHERE FilterID='" & Replace(sFilterID, "'", "''") & "'")
               oDBCommand.CommandText = sbSQL.ToString()
               oDBCommand.ExecuteNonQuery()

               oDBConnection.Close()
               sMessage = "The Filter <B>" & Server.HtmlEncode(sFilterName) & "</B> has been deleted."
            Else
               oDataReader.Close()
               oDBConnection.Close()
               sMessage = "The Filter was not deleted because it could not be found."
            End If

            oDataReader = Nothing
            oDBCommand.Dispose()
            oDBConnection.Dispose()

         Catch
            ' Any failure, including a failed connect, replaces the message. The reply page is
            ' still written below.
            sMessage = "An error occurred when deleting the Filter.  Please try again."
         End Try

         ' When the filter was not found, or an error came before the row was read, sDataSourceID
         ' is still Nothing, and that is what gets stored.
         Session("LastDataSourceID") = sDataSourceID
         Session("LastFilterID") = sFilterID

         Response.Write("<HTML>" & vbCrLf)
         Response.Write("<HEAD>" & vbCrLf)
         Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbCrLf)
         Response.Write("function callParent()" & vbCrLf)
         Response.Write("{" & vbCrLf)
         ' The second argument tags the call as "DeleteFilter;" followed by the ID, passed through
         ' MakeJSText like the message. The third argument is true.
         Response.Write("window.parent.showMessageBox('" & MakeJSText(sMessage) & "','DeleteFilter;" & MakeJSText(sFilterID) & "',true)" & vbCrLf)
         Response.Write("}" & vbCrLf)
         Response.Write("</SCRIPT>" & vbCrLf)
         Response.Write("</HEAD>" & vbCrLf)
         Response.Write("<BODY onLoad=callParent()>" & vbCrLf)
         Response.Write("</BODY>" & vbCrLf)
         Response.Write("</HTML>" & vbCrLf)
      End If

   End Sub

End Class
