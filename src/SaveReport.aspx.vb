Imports System.Text

Public Class SaveReport
    Inherits System.Web.UI.Page

    Sub Main()
        '*****************************************************************************
        'Procedure:		Main
        'Purpose:		Handles saving of the report
        'Arguments:		None
        'Returns:		Nothing - Writes back to client window
        'Date Created:	11/9/2003
        '*****************************************************************************
        Dim strNewReportID As String
        Dim strDataSourceID As String
        Dim strReportType As String
        Dim rstReportDef As IDataReader
        Dim lngReportField As Integer
        Dim cnnDatabase As IDbConnection
        Dim cmdDatabase As IDbCommand
        Dim bTotal As Char
        Dim bGroupBy As Char
        Dim strParameterString As String
        Dim bNewRecord As Boolean
        Dim strFinalMessage As String
        Dim sb As New StringBuilder("")

        'Check the user's permissions
        If Session("User.UserID") = "" Then
            'only urls within this application can run this .aspx page
            Response.Clear()
            Server.Execute("Logon.aspx")
            Exit Sub
        End If

        Try
            'Use the helper function from the module to get data objects
            GetDataObjects(ApplicationDataProviderName, cnnDatabase, _
                        cmdDatabase, strParameterString)

            'Set the connection string and then open the connection
            cnnDatabase.ConnectionString = ApplicationConnectionString
            cnnDatabase.Open()

            'Tell the command object which connection to use
            cmdDatabase.Connection = cnnDatabase

            'The old report is replaced in one transaction, so a failed save keeps it
            cmdDatabase.Transaction = cnnDatabase.BeginTransaction()

            'Get the DataSource that we are working with
            strDataSourceID = Request.Form("DataSourceID")
            'Get the report type
            strReportType = Left(Request.Form("ReportType"), 1)

            'Check if the report name entered by the user has already been used
            'If it exists, we will overwrite the existing one
            sb.Remove(0, sb.Length)
            sb.Append("SELECT * FROM Report WHERE UserID = '" & SqlText(Session("User.UserID")) & _
                "' AND DataSourceID='" & SqlText(strDataSourceID) & "' AND ReportName='" & _
                SqlText(Trim(Request.Form("ReportName"))) & "'")
            cmdDatabase.CommandText = sb.ToString()
            rstReportDef = cmdDatabase.ExecuteReader()

            If rstReportDef.Read() Then
                'Report with the name also exists
                bNewRecord = False
                'Get the ReportID
                strNewReportID = rstReportDef("ReportID")
                rstReportDef.Close()

                'To update the Report table, I need to first delete the
                'matched records in ReportDetail table and Report table
                sb.Remove(0, sb.Length)
                sb.Append("DELETE FROM ReportDetail " & _
                    "WHERE ReportID='" & SqlText(strNewReportID) & "'")
                cmdDatabase.CommandText = sb.ToString()
                cmdDatabase.ExecuteNonQuery()

                sb.Remove(0, sb.Length)
                sb.Append("DELETE FROM Report " & _
                    "WHERE ReportID='" & SqlText(strNewReportID) & "'")
                cmdDatabase.CommandText = sb.ToString()
                cmdDatabase.ExecuteNonQuery()
            Else
                'Report does not exist, generate random GUID
                bNewRecord = True
                strNewReportID = GenerateGUID()
                rstReportDef.Close()
            End If

            'Write the record to the table Report
            sb.Remove(0, sb.Length)
            sb.Append("INSERT INTO Report (ReportID,UserID,DataSourceID,ReportName,ReportTitle,ReportSubTitle,DetailSummaryFlag,DrillDownToID) ")
            sb.Append("VALUES ('" & SqlText(strNewReportID) & "','" & SqlText(Session("User.UserID")) & _
                "','" & SqlText(strDataSourceID) & "','" & SqlText(Trim(Request.Form("ReportName"))) & _
                "','" & SqlText(Request.Form("ReportTitle")) & "','" & _
                SqlText(Request.Form("ReportSubTitle")) & "','" & SqlText(strReportType) & _
                "','" & SqlText(Request.Form("DrillDownToID")) & "')")
            cmdDatabase.CommandText = sb.ToString()
            cmdDatabase.ExecuteNonQuery()

            'Update the LastSavedDate field
            UpdateDateTimeField(cmdDatabase, strParameterString, "Report", _
                                "LastSavedDate", "ReportID='" & SqlText(strNewReportID) & "'", _
                                Now())

            'Write the report details to the table ReportDetail
            For lngReportField = 0 To CInt(Request.Form("NumReportFields")) - 1
                'Check condition from checkboxes to see if Group By Yes or Total Yes
                If Request.Form("ReportFieldsGroupBy" + CStr(lngReportField)) = "true" Then
                    bGroupBy = "Y"
                Else
                    bGroupBy = "N"
                End If

                If Request.Form("ReportFieldsTotal" + CStr(lngReportField)) = "true" Then
                    bTotal = "Y"
                Else
                    bTotal = "N"
                End If

                'Write the information to ReportDetail
                sb.Remove(0, sb.Length)
                sb.Append("INSERT INTO ReportDetail (ReportID,ColumnNumber,ColumnName,OrderBy,GroupBy,Total) ")
                sb.Append("VALUES ('" & SqlText(strNewReportID) & "'," & CStr(lngReportField) & ",'" & _
                    SqlText(Request.Form("ReportField" + CStr(lngReportField))) & "','")
                sb.Append(SqlText(Request.Form("ReportFieldsOrderBy" + CStr(lngReportField))) & _
                    "','" & bGroupBy & "','" & bTotal & "')")
                cmdDatabase.CommandText = sb.ToString()
                cmdDatabase.ExecuteNonQuery()
            Next

            'Clean up memory resources
            cmdDatabase.Transaction.Commit()
            cnnDatabase.Close()
            rstReportDef = Nothing
            cmdDatabase.Dispose()
            cnnDatabase.Dispose()

            'Call the helper function in the module to make the SQL strings
            MakeSQLFromReport(strNewReportID)

            'Write message in the status bar telling the user that the Report was saved
            If bNewRecord Then
                'New report records are saved
                strFinalMessage = "Your Report has been saved with the name <B>" & _
                    Server.HtmlEncode(Trim(Request.Form("ReportName"))) & "</B>"
            Else
                'Existing report record is modified
                strFinalMessage = "The Report <B>" & Server.HtmlEncode(Request.Form("ReportName")) & "</B> has been saved."
            End If
        Catch e As Exception
            'Error occurred
            strFinalMessage = "An error occurred when saving the Report.  Please try again."
            'Closing rolls back what was not committed; the designer keeps the report it has
            If Not cnnDatabase Is Nothing Then cnnDatabase.Close()
            bNewRecord = False
        End Try

        'Set Session variables for the Report page
        'These variables allow the page to remember the last
        'used DataSource and Report if the user navigates back to the page
        Session("LastDataSourceID") = strDataSourceID
        Session("LastReportID") = strNewReportID

        'Write output to browser
        Response.Write("<HTML>" & vbCrLf)
        Response.Write("<HEAD>" & vbCrLf)
        Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbCrLf)
        Response.Write("function callParent()" & vbCrLf)
        Response.Write("{" & vbCrLf)
        If bNewRecord Then
            Response.Write("window.parent.showMessageBox('" & JsText(strFinalMessage) & _
                "','SaveReportAs;" & JsText(Server.HtmlEncode(strNewReportID)) & "',true)" & vbCrLf)
        Else
            Response.Write("window.parent.showMessageBox('" & JsText(strFinalMessage) & _
                "','',true)" & vbCrLf)
        End If
        Response.Write("}" & vbCrLf)
        Response.Write("</SCRIPT>" & vbCrLf)
        Response.Write("</HEAD>" & vbCrLf)
        Response.Write("<BODY onLoad=callParent()>" & vbCrLf)
        Response.Write("</BODY>" & vbCrLf)
        Response.Write("</HTML>" & vbCrLf)
    End Sub

    Private Function SqlText(ByVal value As Object) As String
        'Doubles single quotes so the value can be placed inside a SQL string literal
        Return Replace(CStr(value), "'", "''")
    End Function

    Private Function JsText(ByVal value As String) As String
        'Escapes a value for use inside a single-quoted JavaScript string literal
        Return Replace(Replace(Replace(Replace(value, "\", "\\"), "'", "\'"), vbCr, "\r"), vbLf, "\n")
    End Function

End Class
