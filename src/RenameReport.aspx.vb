Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Renames one of the signed-in user's reports using the posted ReportID and NewReportName, and
''' answers with a page whose onload script passes the result to the parent window.
''' </summary>
Public Class RenameReport : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Finds the report by session user and posted ID, changes its name only if a row was read,
    ''' stores the last IDs in session, and writes the reply page whether or not an exception
    ''' occurred.
    ''' </summary>
    Public Sub Main()

        Dim sbSQL As New StringBuilder("")

        '  Make sure the user is logged in.
        '----------------------------------
        If Session("User.UserID") = "" Then
            ' Buffered output is discarded so the logon page alone is returned, and the rest of
            ' Main is skipped.
            Response.Clear()
            Server.Execute("Logon.aspx")
            Exit Sub
        End If

        Dim blnReportFound As Boolean
        Dim strReportID As String
        Dim strReportName As String
        Dim strDataSourceID As String
        Dim strMessage As String
        Dim cnnDB As IDbConnection
        Dim cmdDB As IDbCommand
        Dim strMarker As String

        Try

            '  Open the Application database.
            '--------------------------------
            GetDataObjects(ApplicationDataProviderName, cnnDB, cmdDB, strMarker)
            ' cnnDB, cmdDB and strMarker come back from GetDataObjects; the marker feeds
            ' AddSQLParameter below.
            cnnDB.ConnectionString = ApplicationConnectionString
            cnnDB.Open()

            cmdDB.Connection = cnnDB
            Dim drDB As IDataReader  ' For general database use.

            '  Look up to make sure the Report exists.
            '-----------------------------------------
            sbSQL.Remove(0, sbSQL.Length)
            ' Matching on the bound user ID limits the lookup to the caller's own reports; the
            ' posted ReportID is trimmed and each ' doubled, so x'y is written as 'x''y'.
            sbSQL.Append("SELECT ReportID,ReportName,DataSourceID FROM Report " & _
                "WHERE UserID=" & AddSQLParameter(cmdDB, strMarker, Session("User.UserID")) & " " & _
                "AND ReportID='" & Replace(Trim(Request.Form("ReportID")), "'", "''") & "'")
            cmdDB.CommandText = sbSQL.ToString
            drDB = cmdDB.ExecuteReader()
            If drDB.Read Then
                blnReportFound = True
                strReportID = CStr(drDB("ReportID"))
                strReportName = CStr(drDB("ReportName"))
                strDataSourceID = CStr(drDB("DataSourceID"))
                drDB.Close()
            Else
                blnReportFound = False
            End If
            ' Removes the bound user ID so the literal-only UPDATE carries no leftover parameter.
            cmdDB.Parameters.Clear()

            '  Update the name of the Report.
            '--------------------------------
            If blnReportFound Then
                sbSQL.Remove(0, sbSQL.Length)
                sbSQL.Append("UPDATE Report SET ReportName='" & _
                    Replace(Trim(Request.Form("NewReportName")), "'", "''") & "' ")
                ' Uses the ID returned by the SELECT rather than the posted one.
                sbSQL.Append("WHERE ReportID = '" & strReportID & "'")
                cmdDB.CommandText = sbSQL.ToString
                cmdDB.ExecuteNonQuery()
            End If

            '  Close the open database connections.
            '-------------------------------------
            cnnDB.Close()
            drDB = Nothing
            cmdDB.Dispose()
            cnnDB.Dispose()

            '  Let the user know it was successful.
            '--------------------------------------
            Session("LastDataSourceID") = strDataSourceID
            ' Both session values become Nothing when no report matched, since the strings were
            ' never set.
            Session("LastReportID") = strReportID
            If blnReportFound Then
                ' HtmlEncode keeps names from breaking the <B> markup of the message; the trimmed
                ' new name is shown as saved.
                strMessage = "The Report <B>" & Server.HtmlEncode(strReportName) & "</B> has been renamed " & _
                        "to <B>" & Server.HtmlEncode(Trim(Request.Form("NewReportName"))) & "</B>"
            Else
                strMessage = "The Report was not renamed because it could not " & _
                    "be found."
            End If

        Catch
            ' An exception after the row was found leaves blnReportFound True, so the reply still
            ' carries the RenameReport callback alongside this error text.
            strMessage = "An error occurred when renaming the Report.  Please try again."
            If Not cnnDB Is Nothing Then cnnDB.Close()

        End Try

        ' The page has no visible content; its onload handler only calls showMessageBox on the
        ' parent frame.
        Response.Write("<HTML>" & vbNewLine)
        Response.Write("<HEAD>" & vbNewLine)
        Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbNewLine)
        Response.Write("function callParent()" & vbNewLine)
        Response.Write("{" & vbNewLine)
        If blnReportFound Then
            ' Sends "RenameReport;" plus the report ID, for example RenameReport;8, as the second
            ' argument; the not-found branch passes an empty string instead.
            Response.Write("window.parent.showMessageBox('" & JSEncode(strMessage) & "','" & "RenameReport" & ";" & JSEncode(strReportID) & "',true)" & vbNewLine)
        Else
            Response.Write("window.parent.showMessageBox('" & JSEncode(strMessage) & "','',true)" & vbNewLine)
        End If
        Response.Write("}" & vbNewLine)
        Response.Write("</SCRIPT>" & vbNewLine)
        Response.Write("</HEAD>" & vbNewLine)
        Response.Write("<BODY onLoad=callParent()>" & vbNewLine)
        Response.Write("</BODY>" & vbNewLine)
        Response.Write("</HTML>" & vbNewLine)

    End Sub

    Private Function JSEncode(ByVal strValue As String) As String
        Dim sbOut As New StringBuilder()
        Dim ch As Char
        If strValue Is Nothing Then Return ""
        For Each ch In strValue
            If AscW(ch) < 32 OrElse ch = "\"c OrElse ch = "'"c OrElse ch = """"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "&"c Then
                sbOut.Append("\u" & AscW(ch).ToString("x4"))
            Else
                sbOut.Append(ch)
            End If
        Next
        Return sbOut.ToString()
    End Function

End Class
