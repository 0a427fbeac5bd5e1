Imports System.Text

Public Class SaveFilter
    Inherits System.Web.UI.Page

    Sub Main()
        '*****************************************************************************
        'Procedure:		Main
        'Purpose:		Handles saving the Filter information
        'Arguments:		None
        'Returns:		Nothing - Writes back to client window
        'Date Created:	11/9/2003
        '*****************************************************************************
        Dim strDataSourceID As String
        Dim lngFilterNumber As Integer
        Dim avarParts() As String
        Dim strFilterID As String
        Dim strFailValue As String
        Dim strFilterType As String
        Dim cnnDatabase As IDbConnection
        Dim cmdCommand As IDbCommand
        Dim rstFilter As IDataReader
        Dim bNewRecord As Boolean
        Dim strParameterString As String
        Dim lngCtr As Integer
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
            'Get the DataSource that we are working with
            strDataSourceID = Request.Form("DataSourceID")

            'Get the FilterType
            strFilterType = Request.Form("FilterType")

            'Verify if there are any invalid values for a date in the form

            'Set a flag to true
            Dim bValid As Boolean = True
            'String to hold the fail value if it exists
            strFailValue = ""

            For lngCtr = 0 To CInt(Request.Form("NumFilters")) - 1
                If Request.Form("FilterFieldType" + CStr(lngCtr)) = "D" Then
                    'Get the parameters for the current filer
                    avarParts = Split(Request.Form("FilterParameters" + CStr(lngCtr)), ",")
                    For lngFilterNumber = 0 To UBound(avarParts)
                        If Not IsDate(avarParts(lngFilterNumber)) Then
                            'If the value is not a date
                            bValid = False
                            strFailValue = avarParts(lngFilterNumber)
                            Exit For
                        Else
                            If Not bValid Then Exit For
                        End If
                    Next
                End If
            Next

            If bValid Then
                'No invalid Dates
                'Use the helper function from the module to get data objects
                GetDataObjects(ApplicationDataProviderName, cnnDatabase, _
                            cmdCommand, strParameterString)

                'Set the connection string and then open the connection
                cnnDatabase.ConnectionString = ApplicationConnectionString
                cnnDatabase.Open()

                'Tell the command object which connection to use
                cmdCommand.Connection = cnnDatabase

                'The old filter is replaced in one transaction, so a failed save keeps it
                cmdCommand.Transaction = cnnDatabase.BeginTransaction()

                If strFilterType <> "B" Then
                    'Handle case where the filter is not a Basic filter

                    'Check if a filter with the name entered by the user already exists
                    'If it exists, we will overwrite the existing filter
                    sb.Remove(0, sb.Length)
                    sb.Append("SELECT * FROM Filter WHERE UserID='" & SqlText(Session("User.UserID")) & _
                        "' AND DataSourceID='" & SqlText(strDataSourceID) & "' AND FilterName='" & _
                        SqlText(Trim(Request.Form("FilterName"))) & "'")
                    cmdCommand.CommandText = sb.ToString()
                    rstFilter = cmdCommand.ExecuteReader()

                    If rstFilter.Read() Then
                        'Filter with the name already exists
                        'Set flag accordingly
                        bNewRecord = False

                        'Get the FilterID
                        strFilterID = rstFilter("FilterID")

                        rstFilter.Close()

                        'To update the Filter table, I need to first delete the
                        'matched records in FilterDetail table and Filter table
                        sb.Remove(0, sb.Length)
                        sb.Append("DELETE FROM FilterDetail " & _
                            "WHERE FilterID='" & SqlText(strFilterID) & "'")
                        cmdCommand.CommandText = sb.ToString()
                        cmdCommand.ExecuteNonQuery()

                        sb.Remove(0, sb.Length)
                        sb.Append("DELETE FROM Filter " & _
                            "WHERE FilterID='" & SqlText(strFilterID) & "'")
                        cmdCommand.CommandText = sb.ToString()
                        cmdCommand.ExecuteNonQuery()
                    Else
                        'Filter does not exist, generate random GUID
                        bNewRecord = True
                        strFilterID = GenerateGUID()

                        rstFilter.Close()
                    End If

                    'Write the record to the table Filter
                    sb.Remove(0, sb.Length)
                    sb.Append("INSERT INTO Filter (FilterID,UserID,DataSourceID,FilterName,FilterType) ")
                    sb.Append("VALUES ('" & SqlText(strFilterID) & "','" & SqlText(Session("User.UserID")) & _
                        "','" & SqlText(strDataSourceID) & "','" & SqlText(Trim(Request.Form("FilterName"))) & _
                        "','U')")
                    cmdCommand.CommandText = sb.ToString()
                    cmdCommand.ExecuteNonQuery()

                    'Update the LastSavedDate field
                    UpdateDateTimeField(cmdCommand, strParameterString, "Filter", _
                                        "LastSavedDate", "FilterID='" & SqlText(strFilterID) & "'", _
                                        Now())
                Else
                    'Handles case when saving a Basic filter
                    strFilterID = Request.Form("FilterID")

                    'Only an administrator saves a Basic filter, and only a Basic filter
                    cmdCommand.CommandText = "SELECT FilterID FROM Filter WHERE FilterID=" & _
                        AddSQLParameter(cmdCommand, strParameterString, strFilterID) & " AND FilterType='B'"
                    rstFilter = cmdCommand.ExecuteReader()
                    If Not rstFilter.Read() Or Session("User.SecurityLevel") <> "A" Then
                        Throw New UnauthorizedAccessException("The Basic filter can't be saved.")
                    End If
                    rstFilter.Close()
                    cmdCommand.Parameters.Clear()

                    'Need to update the Filter table because the "Where clause" section
                    'has changes
                    'First delete the matched records in FilterDetail table
                    sb.Remove(0, sb.Length)
                    sb.Append("DELETE FROM FilterDetail " & _
                        "WHERE FilterID='" & SqlText(strFilterID) & "'")
                    cmdCommand.CommandText = sb.ToString()
                    cmdCommand.ExecuteNonQuery()

                    'Set the WHERE clause, Total description, and total text only
                    'fields in Filter table to empty strings
                    sb.Remove(0, sb.Length)
                    sb.Append("UPDATE Filter SET WHEREClause='',FilterDescription='',FilterDescriptionTextOnly='' WHERE FilterID='" & SqlText(strFilterID) & "'")
                    cmdCommand.CommandText = sb.ToString()
                    cmdCommand.ExecuteNonQuery()
                End If

                'Write the Filter details to the table FilterDetail
                For lngCtr = 0 To CInt(Request.Form("NumFilters")) - 1
                    sb.Remove(0, sb.Length)
                    sb.Append("INSERT INTO FilterDetail (FilterID,FilterNumber,Conjunction,ColumnName,Operator,Parameters) ")
                    sb.Append("VALUES ('" & SqlText(strFilterID) & "'," & CStr(lngCtr) & ",'" & _
                        SqlText(IIf(Request.Form("FilterConjunction" + CStr(lngCtr)) = "", " ", _
                            Request.Form("FilterConjunction" + CStr(lngCtr)))) & "','")
                    sb.Append(SqlText(Request.Form("FilterField" + CStr(lngCtr))) & "','" & _
                        SqlText(Request.Form("FilterOperator" + CStr(lngCtr))) & "','")
                    sb.Append(SqlText(Request.Form("FilterParameters" + CStr(lngCtr))) & "')")
                    cmdCommand.CommandText = sb.ToString()
                    cmdCommand.ExecuteNonQuery()
                Next

                'Clean up memory resources
                cmdCommand.Transaction.Commit()
                cnnDatabase.Close()
                rstFilter = Nothing
                cmdCommand.Dispose()
                cnnDatabase.Dispose()

                'Set Session variables for the Filter page
                'These variables allow the page to remember the last
                'used DataSource and Filter if the user navigates back to the page
                Session("LastDataSourceID") = strDataSourceID
                Session("LastFilterID") = strFilterID

                'Check if all fields in the "Where clause" section have values
                'We need the check to make sure the program executes the MakeSQLFromFilter
                'function properly
                'Clear the Stringbuilder
                sb.Remove(0, sb.Length)

                If CInt(Request.Form("NumFilters")) >= 1 Then
                    'If the filter has at least one condition, we update the fields
                    'Total description, and total text only in Filter table to form the SQL
                    'statement to populate the "Records"/"Totals" section
                    MakeSQLFromFilter(strDataSourceID, strFilterID, strFilterType)
                End If

                'Write message in the status bar telling the user that the Filter was saved
                If bNewRecord Then
                    'New Filter records are saved
                    strFinalMessage = "Your Filter has been saved with the name <B>" & _
                        Server.HtmlEncode(Trim(Request.Form("FilterName"))) & "</B>"
                Else
                    'Existing Filter record is modified
                    If strFilterType = "B" Then
                        'Display message when a Basic filter is saved
                        strFinalMessage = "The <B>" & Server.HtmlEncode(Request.Form("FilterName")) & _
                            "</B> has been saved."
                    Else
                        'Display message when a user-defined filter is saved
                        strFinalMessage = "The Filter <B>" & Server.HtmlEncode(Request.Form("FilterName")) & _
                            "</B> has been saved."
                    End If
                End If
            Else
                'Case of one or more invalid Date
                strFinalMessage = "<B>" & Server.HtmlEncode(strFailValue) & _
                    "</B> is an invalid value for a Date.  " & _
                    "The Filter was not saved.  " & _
                    "Please re-enter a valiid Date value."
            End If

        Catch e As Exception
            strFinalMessage = "An error occurred when saving the Filter.  Please try again."
            'Closing rolls back what was not committed; the editor keeps the filter it has
            If Not cnnDatabase Is Nothing Then cnnDatabase.Close()
            bNewRecord = False
        End Try

        'Write output to browser
        Response.Write("<HTML>" & vbCrLf)
        Response.Write("<HEAD>" & vbCrLf)
        Response.Write("<SCRIPT LANGUAGE=JavaScript>" & vbCrLf)
        Response.Write("function callParent()" & vbCrLf)
        Response.Write("{" & vbCrLf)
        If bNewRecord Then
            Response.Write("window.parent.showMessageBox('" & JsText(strFinalMessage) & _
                "','SaveFilterAs;" & JsText(Server.HtmlEncode(strFilterID)) & "',true)" & vbCrLf)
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
