Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Renames one of the signed-in user's filters using the posted FilterID and NewFilterName, then
''' replies with a small page whose onload script reports the outcome to the parent window.
''' </summary>
Public Class RenameFilter : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Looks up the filter by the session user and posted ID, updates its name only when a row
    ''' matched, records the last IDs in session, and always writes the reply page, even after an
    ''' error.
    ''' </summary>
    Public Sub Main()

        Dim sbSQL As New StringBuilder("")

        '  Make sure the user is logged in.
        '----------------------------------
        If Session("User.UserID") = "" Then
            ' Clearing drops any buffered output so only the logon page is sent, and Exit Sub
            ' skips the reply script.
            Response.Clear()
            Server.Execute("Logon.aspx")
            Exit Sub
        End If

        Dim blnFilterFound As Boolean
        Dim strFilterID As String
        Dim strFilterName As String
        Dim strDataSourceID As String
        Dim strMessage As String
        Dim cnnDB As IDbConnection
        Dim cmdDB As IDbCommand
        Dim strMarker As String

        Try

            '  Open the Application database.
            '--------------------------------
            GetDataObjects(ApplicationDataProviderName, cnnDB, cmdDB, strMarker)
            ' GetDataObjects fills in cnnDB, cmdDB and strMarker for the application provider;
            ' strMarker is later passed to AddSQLParameter.
            cnnDB.ConnectionString = ApplicationConnectionString
            cnnDB.Open()

            cmdDB.Connection = cnnDB
            Dim drDB As IDataReader  ' For general database use.

            '  Look up to make sure the Filter exists.
            '-----------------------------------------
            sbSQL.Remove(0, sbSQL.Length)
            ' The user ID is bound through AddSQLParameter, so only filters owned by the current
            ' user can match; the posted ID is trimmed and its quotes doubled, so ab'c becomes
            ' 'ab''c' in the literal.
            sbSQL.Append("SELECT FilterID,FilterName,DataSourceID FROM Filter " & _
                "WHERE UserID=" & AddSQLParameter(cmdDB, strMarker, Session("User.UserID")) & " " & _
                "AND FilterID='" & Replace(Trim(Request.Form("FilterID")), "'", "''") & "'")
            cmdDB.CommandText = sbSQL.ToString
            drDB = cmdDB.ExecuteReader()
            If drDB.Read Then
                blnFilterFound = True
                strFilterID = CStr(drDB("FilterID"))
                strFilterName = CStr(drDB("FilterName"))
                strDataSourceID = CStr(drDB("DataSourceID"))
                drDB.Close()
            Else
                blnFilterFound = False
            End If
            ' Drops the user-ID parameter so the UPDATE, which has no placeholders, runs with none
            ' attached.
            cmdDB.Parameters.Clear()

            '  Update the name of the Filter.
            '--------------------------------
            If blnFilterFound Then
                sbSQL.Remove(0, sbSQL.Length)
                sbSQL.Append("UPDATE Filter SET FilterName='" & _
                    Replace(Trim(Request.Form("NewFilterName")), "'", "''") & "' ")
                ' The row is keyed by the ID read back from the table, not the raw posted value.
                sbSQL.Append("WHERE FilterID = '" & strFilterID & "'")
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
            ' When nothing matched, both values stored here are Nothing because neither string was
            ' assigned.
            Session("LastFilterID") = strFilterID
            If blnFilterFound Then
                ' Both names are HTML-encoded because the message carries <B> tags and is shown as
                ' markup; the new name appears trimmed, as it was saved.
                strMessage = "The Filter <B>" & Server.HtmlEncode(strFilterName) & "</B> has been renamed " & _
                        "to <B>" & Server.HtmlEncode(Trim(Request.Form("NewFilterName"))) & "</B>"
            Else
                strMessage = "The Filter was not renamed because it could not " & _
                    "be found."
            End If

        Catch
            ' blnFilterFound keeps its value here, so a failure during the UPDATE still sends the
            ' RenameFilter callback, but with this error text.
            strMessage = "An error occurred when renaming the Filter.  Please try again."
            If Not cnnDB Is Nothing Then cnnDB.Close()

        End Try

        ' The reply is an empty page meant for a frame; on load it calls showMessageBox on the
        ' parent window.
        Response.Write("<HTML>" & vbNewLine)
        Response.Write("<HEAD>" & vbNewLine)
        Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbNewLine)
        Response.Write("function callParent()" & vbNewLine)
        Response.Write("{" & vbNewLine)
        If blnFilterFound Then
            ' The second argument is "RenameFilter;" plus the filter ID, for example
            ' RenameFilter;17; on the not-found path it is an empty string.
            Response.Write("window.parent.showMessageBox('" & JSEncode(strMessage) & "','" & "RenameFilter" & ";" & JSEncode(strFilterID) & "',true)" & vbNewLine)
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
