Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports System.IO

''' <summary>
''' Removes the user's generated download file from disk and clears the session values that describe
''' it.
''' </summary>
Public Class DeleteDownloadReport
   Inherits System.Web.UI.Page

   Public Sub Main()

      If Session("User.UserID") = "" Then
         Response.Clear()
         Server.Execute("Logon.aspx")
      Else
         ' Acts only when a download path is stored. The session fields are cleared after
         ' File.Delete, so any failure, which the empty Catch swallows, leaves all four values
         ' set.
         If Session("DownloadFileName") <> "" Then
            Try
               File.Delete(Session("DownloadFileName"))
               Session("DownloadFileName") = ""
               Session("OutputFormat") = ""
               Session("OutputFileName") = ""
               Session("OutputFileExtension") = ""
            Catch
            End Try
         End If
      End If
   End Sub

End Class
