Option Explicit On 

Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports Aspose.Excel

''' <summary>
''' A page whose Main writes a small HTML document holding a table with ID Recordset1, and whose
''' body calls a function on window.parent once it has loaded.
''' </summary>
Public Class GetLookupList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The result comes from two queries: the application database gives the chosen data source's
    ''' connection string, provider name and table/view name, and that source then gives the field's
    ''' lookup values. Success and every error path all write the same table ID, Recordset1.
    ''' </summary>
    Public Sub Main()

        Dim objCmd As System.Data.IDbCommand
        Dim objConn As System.Data.IDbConnection
        Dim objRS As IDataReader
        Dim strProviderName As String
        Dim strConnectionString As String
        Dim strSQLCommand As New StringBuilder("")
        Dim strDataSourceID As String
        Dim strTableViewName As String
        Dim strCallback As String
        Dim strFieldName As String

        ' check for user credentials
        If Session("User.UserID") = "" Then
            Response.Clear()
            Server.Execute("Logon.aspx")
            Exit Sub
        End If
        strDataSourceID = Request.QueryString("DataSourceID")
        strCallback = Request.QueryString("Callback")
        strFieldName = Request.QueryString("FieldName")

        Response.Write("<HTML>" & vbCrLf)
        Response.Write("<HEAD>" & vbCrLf)
        Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbCrLf)
        Response.Write("function callParent()" & vbCrLf)
        Response.Write("{" & vbCrLf)
        ' the callback is a call of one of the parent page's functions, such as lookupListLoaded(0)
        If System.Text.RegularExpressions.Regex.IsMatch(strCallback, "^[A-Za-z_]\w*\([\w,]*\)$") Then
            Response.Write("window.parent." & strCallback & ";" & vbCrLf)
        End If
        Response.Write("}" & vbCrLf)
        Response.Write("</SCRIPT>" & vbCrLf)
        Response.Write("<BODY onLoad=callParent()>" & vbCrLf)
        ' An empty FieldName skips both queries and writes one Error row with the code
        ' NoFieldName.
        If Not strFieldName = "" Then
            ' an unknown data source, or one that can't be reached, gives the Error row
            On Error Resume Next
            GetDataObjects(ApplicationDataProviderName, objConn, objCmd)
            objConn.ConnectionString = ApplicationConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            strSQLCommand.Remove(0, strSQLCommand.Length)
            strSQLCommand.Append("SELECT ds.ConnectionString,ds.TableViewName,dp.DataProviderName ")
            strSQLCommand.Append("FROM DataSource AS ds INNER JOIN DataProvider AS dp ON dp.DataProviderID = ds.DataProviderID ")
            ' Doubling single quotes keeps the ID inside the SQL literal: O'Neil becomes
            ' 'O''Neil'.
            strSQLCommand.Append("WHERE ds.DataSourceID='" & Replace(strDataSourceID, "'", "''") & "'")
            objCmd.CommandText = strSQLCommand.ToString
            objRS = objCmd.ExecuteReader()

            ' Only the first matching row is used. If no row matches, all three values are empty,
            ' so the next GetDataObjects call gets an empty provider name.
            If objRS.Read() Then
                strConnectionString = objRS("ConnectionString")
                strProviderName = objRS("DataProviderName")
                strTableViewName = objRS("TableViewName")
            Else
                strConnectionString = ""
                strProviderName = ""
                strTableViewName = ""
            End If
            ' The application connection is closed and disposed before the same variables are
            ' reused for the chosen data source.
            objRS.Close()
            objConn.Close()
            objCmd.Dispose()
            objConn.Dispose()

            ' get connection parameters of data source chosen
            GetDataObjects(strProviderName, objConn, objCmd)
            objConn.ConnectionString = strConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            strSQLCommand.Remove(0, strSQLCommand.Length)
            ' The table name is TableViewName with "Lookup" appended. For example, TableViewName
            ' Orders reads OrdersLookup, keeps the rows whose ColumnName equals the field, and
            ' sorts them by value.
            strSQLCommand.Append("SELECT LookupValue FROM " & strTableViewName & "Lookup WHERE ColumnName='" & Replace(strFieldName, "'", "''") & "' ORDER BY LookupValue;")

            objCmd.CommandText = strSQLCommand.ToString
            objRS = objCmd.ExecuteReader()
            If Err.Number = 0 Then
                ' Each lookup value becomes one single-cell row under a header holding the
                ' HTML-encoded field name.
                Response.Write("<TABLE ID=Recordset1 BORDER=1>" & vbCrLf)
                Response.Write("<TR>" & vbCrLf)
                Response.Write("<TH>" & Server.HtmlEncode(strFieldName) & "</TH>" & vbCrLf)
                Response.Write("</TR>" & vbCrLf)
                While objRS.Read()
                    Response.Write("<TR><TD>")
                    Response.Write(objRS("LookupValue"))
                    Response.Write("</TD></TR>" & vbCrLf)
                End While
                Response.Write("</TABLE>" & vbCrLf)
            Else
                ' The Error row holds three cells: the word Error, the error number, and its
                ' description.
                Response.Write("<TABLE ID=Recordset1 BORDER=1>" & vbCrLf)
                Response.Write("<TR>" & vbCrLf)
                Response.Write("<TD>Error</TD>" & vbCrLf)
                Response.Write("<TD>" & CStr(Err.Number) & "</TD>" & vbCrLf)
                Response.Write("<TD>" & Err.Description & "</TD>" & vbCrLf)
                Response.Write("</TR>" & vbCrLf)
                Response.Write("</TABLE>" & vbCrLf)
            End If
            objRS.Close()
        Else
            Response.Write("<TABLE ID=Recordset1 BORDER=1>" & vbCrLf)
            Response.Write("<TR>")
            Response.Write("<TD>Error</TD>" & vbCrLf)
            Response.Write("<TD>NoFieldName</TD>" & vbCrLf)
            Response.Write("<TD>No FieldName Specified</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)
        End If
        ' When FieldName was empty, objConn and objCmd are still Nothing, so these checks skip the
        ' close and dispose calls.
        If Not objConn Is Nothing Then objConn.Close()
        objRS = Nothing
        If Not objCmd Is Nothing Then objCmd.Dispose()
        If Not objConn Is Nothing Then objConn.Dispose()

        ' Every path except the logon hand-off reaches here, so the body and document are always
        ' closed.
        Response.Write("</BODY>" & vbCrLf)
        Response.Write("</HTML>" & vbCrLf)
    End Sub

End Class
