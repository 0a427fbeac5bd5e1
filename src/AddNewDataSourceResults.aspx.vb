Imports System.Data
Imports System.Text
Imports ezWebReports.GlobalModule

Public Class AddNewDataSourceResults
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles the post from AddNewDataSource.aspx. It inserts a DataSource row, then connects to
    ''' the new source with its chosen provider and records each of its columns in
    ''' DataSourceColumns. If that connection or import fails, every row written under the new ID is
    ''' deleted again.
    ''' </summary>
    Public Sub Main()
        Dim cmd1 As IDbCommand
        Dim conn1 As IDbConnection
        Dim cmd2 As IDbCommand
        Dim conn2 As IDbConnection

        ' One builder is reused for every column insert and cleared with Remove before each
        ' statement is built.
        Dim sbSQL As New StringBuilder

        Try
            'Check the session variable to confirm user is logged in
            If Session("User.UserID") = "" Then
                ' With no user ID in the session, the buffered output is dropped and Logon.aspx is
                ' rendered in place of this page.
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            If Session("User.SecurityLevel") <> "A" Then
                Response.Write("<BR><BR><B>You don't have permissions to access this page.</B>")
                Exit Sub
            End If

            'Display the menu
            WriteMainMenu(Request, Response, Session)

            Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD CLASS=Header>ADD NEW DATA SOURCE</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)

            Response.Write("<BR>" & vbCrLf)

            'The table/view name goes into the data source's SQL, so it must be a name
            If Not IsTableViewName(Request.Form("TableViewName")) Then
                ' The posted name is HTML-encoded before it is echoed back, and the page stops
                ' before any database work is done.
                Response.Write("<BR><BR><B>The Table/View Name " & Server.HtmlEncode(Request.Form("TableViewName")) & " is not a valid name. &nbsp;Please enter the name of a table or view.</B>")
                Exit Sub
            End If

            'Get the data source name in the request form
            'Form contains value, so add the new data source
            Dim strParameterString As String
            ' cmd1 and conn1 work on the application database; strParameterString comes from
            ' GetDataObjects and is later handed to AddSQLParameter and UpdateDateTimeField.
            GetDataObjects(ApplicationDataProviderName, conn1, cmd1, strParameterString)
            conn1.ConnectionString = ApplicationConnectionString
            conn1.Open()
            cmd1.Connection = conn1

            'Make sure that the requested Data Source Name does not already exist
            Dim rdr1 As IDataReader
            ' Single quotes are doubled inside the literal, so a name such as O'Neil is matched as
            ' 'O''Neil'.
            cmd1.CommandText = "SELECT DataSourceID,DataSourceName FROM DataSource WHERE DataSourceName = '" & Replace(Request.Form("DataSourceName"), "'", "''") & "'"
            rdr1 = cmd1.ExecuteReader
            If rdr1.Read Then
                'Requested Data Source Name already exists
                Response.Write("<BR><BR><B>The Data Source " & Server.HtmlEncode(Request.Form("DataSourceName")) & " already exists. &nbsp;Please select another Data Source Name.</B>")
                ' A matching row means the name is taken, so the reader, connection and command
                ' are released and nothing is inserted.
                rdr1.Close()
                rdr1 = Nothing
                conn1.Close()
                cmd1.Dispose()
                conn1.Dispose()
                Exit Sub
            End If
            rdr1.Close()

            ' The generated ID is the key for the DataSource row, for every DataSourceColumns row
            ' and for the cleanup deletes, so it must not change between those steps.
            Dim strNewDataSourceID As String = GenerateGUID()

            ' The connection string is added as a command parameter through AddSQLParameter, while
            ' the other values are quoted literals; every new source starts with IsOnline 'Y'.
            cmd1.CommandText = "INSERT INTO DataSource (DataSourceID,DataSourceName,DataProviderID,TableViewName,ConnectionString,IsOnline) " & _
                " VALUES('" & strNewDataSourceID & "','" & Replace(Request.Form("DataSourceName"), "'", "''") & "','" & Replace(Request.Form("DataProviderID"), "'", "''") & _
                       "','" & Replace(Request.Form("TableViewName"), "'", "''") & "'," & AddSQLParameter(cmd1, strParameterString, Request.Form("ConnectionString")) & ",'Y')"
            cmd1.ExecuteNonQuery()
            ' LastRefreshedDate is written in a separate update, set to the current time, for the
            ' row just inserted.
            UpdateDateTimeField(cmd1, strParameterString, "DataSource", "LastRefreshedDate", "DataSourceID='" & strNewDataSourceID & "'", Now)

            Dim strNewDataProviderName As String
            ' The provider name is looked up from the posted ID so that the connection to the new
            ' source is built with that provider's objects; the value is read from the first
            ' returned row.
            cmd1.CommandText = "SELECT DataProviderName FROM DataProvider WHERE DataProviderID='" & Replace(Request.Form("DataProviderID"), "'", "''") & "'"
            rdr1 = cmd1.ExecuteReader()
            rdr1.Read()
            strNewDataProviderName = rdr1("DataProviderName")
            rdr1.Close()

            Try
                'Connect to the new data source
                'If successful, import the table name & column definitions
                GetDataObjects(strNewDataProviderName, conn2, cmd2, "?")
                ' The user's connection string is used as given; a failure to open it goes to the
                ' inner Catch, which removes the new rows.
                conn2.ConnectionString = Request.Form("ConnectionString")
                conn2.Open()
                cmd2.Connection = conn2

                'Get the column name & definitions from the table/view
                cmd2.CommandText = "SELECT * FROM " & Request.Form("TableViewName") & " WHERE 0=1"
                ' The query's WHERE 0=1 returns no rows, but the reader still describes every
                ' column, so names and types are read without fetching any data; the Read below
                ' returns False.
                Dim rdr2 As IDataReader
                rdr2 = cmd2.ExecuteReader()
                rdr2.Read()
                Dim i As Integer
                Dim strDataType As String
                ' One DataSourceColumns row is written per column, with ColumnName and Description
                ' both set to the column's name.
                For i = 0 To rdr2.FieldCount - 1
                    sbSQL.Remove(0, sbSQL.Length)
                    sbSQL.Append("INSERT INTO DataSourceColumns (DataSourceID,ColumnName,Description,DataType,IsCurrency,Decimals,Width,Heading,HasLookupList,ExampleValue1,ExampleValue2) ")
                    sbSQL.Append("VALUES (")
                    sbSQL.Append("'" & strNewDataSourceID & "',")
                    sbSQL.Append("'" & Replace(rdr2.GetName(i), "'", "''") & "',")
                    sbSQL.Append("'" & Replace(rdr2.GetName(i), "'", "''") & "',")
                    sbSQL.Append("'")
                    strDataType = rdr2.GetFieldType(i).ToString
                    ' String columns are typed "A", DateTime columns "D", and every other type
                    ' "N"; an Int32 or Decimal column, for example, becomes "N".
                    Select Case strDataType
                        Case "System.String"
                            sbSQL.Append("A")
                        Case "System.DateTime"
                            sbSQL.Append("D")
                        Case Else
                            sbSQL.Append("N")
                    End Select
                    ' IsCurrency starts as 'N' and Decimals as 0 for every imported column.
                    sbSQL.Append("','N',0,")
                    ' Width defaults to 150 for strings and 75 for all other types.
                    Select Case strDataType
                        Case "System.String"
                            sbSQL.Append("150,")
                        Case Else
                            sbSQL.Append("75,")
                    End Select
                    ' The heading puts a line break before the name, so a column Amount gets the
                    ' heading '<BR>Amount'.
                    sbSQL.Append("'<BR>" & Replace(rdr2.GetName(i), "'", "''") & "',")
                    sbSQL.Append("'N',")
                    ' Placeholder example values depend on the type: two text values, two dates,
                    ' or 1 and 2.
                    Select Case strDataType
                        Case "System.String"
                            sbSQL.Append("'Value1','Value2'")
                        Case "System.DateTime"
                            sbSQL.Append("'01/01/2003','02/01/2003'")
                        Case Else
                            sbSQL.Append("'1','2'")
                    End Select
                    sbSQL.Append(")")
                    cmd1.CommandText = sbSQL.ToString
                    cmd1.ExecuteNonQuery()
                Next i
                rdr2.Close()

                'Add the RecordCount field
                sbSQL.Remove(0, sbSQL.Length)
                ' After the real columns, every data source also gets a RecordCount column of type
                ' N, width 50, with a two-line heading.
                sbSQL.Append("INSERT INTO DataSourceColumns (DataSourceID,ColumnName,Description,DataType,IsCurrency,Decimals,Width,Heading,HasLookupList,ExampleValue1,ExampleValue2) ")
                sbSQL.Append("VALUES (")
                sbSQL.Append("'" & strNewDataSourceID & "',")
                sbSQL.Append("'RecordCount','Record Count','N','N',0,50,'Record<BR>Count','N','1','2')")
                cmd1.CommandText = sbSQL.ToString
                cmd1.ExecuteNonQuery()

                ' conn2 is closed first; conn1 had to stay open until the last insert above.
                conn2.Close()
                conn2.Dispose()
                cmd2.Dispose()

                conn1.Close()
                conn1.Dispose()
                cmd1.Dispose()

                Response.Write("<BR><B>The Data Source '" & Server.HtmlEncode(Request.Form("DataSourceName")) & "' has been added.</B>" & vbCrLf)
                Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Add Another Data Source' ONCLICK=JavaScript:document.location.href='AddNewDataSource.aspx';> &nbsp; <INPUT TYPE=BUTTON CLASS=BUTTON VALUE='View/Edit Data Sources' ONCLICK=JavaScript:document.location.href='ViewEditDataSources.aspx';>")

            Catch
                'Could not connect using the supplied connection string.
                'Remove the data source, with any columns already added, and display a message
                If Not conn2 Is Nothing Then conn2.Close()
                ' Columns are deleted before the DataSource row, removing any that were imported
                ' before the failure, whether it came from connecting or from reading the schema.
                cmd1.CommandText = "DELETE FROM DataSourceColumns WHERE DataSourceID = '" & strNewDataSourceID & "'"
                cmd1.ExecuteNonQuery()
                cmd1.CommandText = "DELETE FROM DataSource WHERE DataSourceID = '" & strNewDataSourceID & "'"
                cmd1.ExecuteNonQuery()
                conn1.Close()
                conn1.Dispose()
                cmd1.Dispose()
                ' The connection string that failed is shown HTML-encoded so the user can check
                ' it.
                Response.Write("<BR><B>Unable to Connect to the Data Source using the Connection String:</B><BR><BR>" & Server.HtmlEncode(Request.Form("ConnectionString")) & vbCrLf)
                Response.Write("<BR><BR><BR><B>The Data Source '" & Server.HtmlEncode(Request.Form("DataSourceName")) & "' was not added.</BR>" & vbCrLf)
            End Try

        Catch
            ' Errors outside the inner Try, such as a failed insert, are stored in the session for
            ' DisplayError.aspx, and the partial output is cleared.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            Response.Clear()
            Server.Execute("DisplayError.aspx")
        End Try
    End Sub
End Class
