Option Explicit On

Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text

Public Class RefreshDataSourceColumns : Inherits Page

    Public Sub Main()

        Dim sbSQL As New StringBuilder()
        Dim cnnDB1 As IDbConnection
        Dim cnnDB2 As IDbConnection

        Try

            If Session("User.UserID") = "" Then
                Response.Clear()
                Server.Transfer("Logon.aspx")
                Exit Sub
            End If

            '  Get the security level of this user.
            '--------------------------------------
            If Session("User.SecurityLevel") <> "A" Then
                Response.Write("<BR><BR><B>You don't have permissions to access this page.</B>")
                Exit Sub
            End If

            '  Write out the HTML to the browser.
            '------------------------------------
            WriteMainMenu(Request, Response, Session)
            Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbNewLine)
            Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbNewLine)
            Response.Write("<TR>" & vbNewLine)
            Response.Write("<TD CLASS=Header>REFRESH DATA SOURCE COLUMNS</TD>" & vbNewLine)
            Response.Write("</TR>" & vbNewLine)
            Response.Write("</TABLE>" & vbNewLine)
            Response.Write("<BR>" & vbNewLine)

            '  Open the Application database.
            '--------------------------------
            Dim cmdDB1 As IDbCommand
            Dim strParameterString As String
            GetDataObjects(ApplicationDataProviderName, cnnDB1, cmdDB1, strParameterString)
            cnnDB1.ConnectionString = ApplicationConnectionString
            cnnDB1.Open()

            cmdDB1.Connection = cnnDB1
            Dim drDB As IDataReader  ' For general database use.

            '  Look up the raw data connection.
            '----------------------------------
            Dim strDataSourceID As String
            Dim strDataSourceName As String
            Dim intDataProviderID As Object
            Dim strConnectionString As String
            Dim strTableViewName As String
            strDataSourceID = Replace(Request.QueryString("DataSourceID"), "'", "''")
            cmdDB1.CommandText = "SELECT DataSourceID,DataSourceName,DataProviderID,ConnectionString,TableViewName " & _
                "FROM DataSource WHERE DataSourceID = '" & strDataSourceID & "'"
            drDB = cmdDB1.ExecuteReader()
            If Not drDB.Read() Then
                Response.Write("<BR><BR><B>Invalid Data Source</B>")
                drDB.Close()
                drDB = Nothing
                cnnDB1.Close()
                cmdDB1.Dispose()
                cnnDB1.Dispose()
                Exit Sub
            End If
            strDataSourceName = CStr(drDB("DataSourceName"))
            intDataProviderID = drDB("DataProviderID")
            strConnectionString = CStr(drDB("ConnectionString"))
            strTableViewName = CStr(drDB("TableViewName"))
            drDB.Close()

            '  Read in all the Data Source Columns.  We will
            '  use the data from it when we regenerate them
            '  later.  It has descriptions, etc entered in
            '  by the user that we don't want to lose.
            '----------------------------------------------
            Dim dscColumns() As dscStructure
            Dim intNumColumns As Integer
            cmdDB1.CommandText = "SELECT * FROM DataSourceColumns " & _
                "WHERE DataSourceID = '" & strDataSourceID & "' " & _
                "ORDER BY ColumnName"
            drDB = cmdDB1.ExecuteReader()
            intNumColumns = 0
            While drDB.Read
                ReDim Preserve dscColumns(intNumColumns)
                dscColumns(intNumColumns).ColumnName = CStr(drDB("ColumnName"))
                dscColumns(intNumColumns).Description = Replace(CStr(drDB("Description")), "'", "''")
                dscColumns(intNumColumns).DataType = CChar(drDB("DataType"))
                dscColumns(intNumColumns).IsCurrency = CChar(drDB("IsCurrency"))
                dscColumns(intNumColumns).Decimals = CInt(drDB("Decimals"))
                dscColumns(intNumColumns).Width = CInt(drDB("Width"))
                dscColumns(intNumColumns).Heading = Replace(CStr(drDB("Heading")), "'", "''")
                dscColumns(intNumColumns).HasLookupList = CChar(drDB("HasLookupList"))
                dscColumns(intNumColumns).ExampleValue1 = Replace(CStr(drDB("ExampleValue1")), "'", "''")
                dscColumns(intNumColumns).ExampleValue2 = Replace(CStr(drDB("ExampleValue2")), "'", "''")
                intNumColumns += 1
            End While
            drDB.Close()
            Dim intMaxColumnCounter As Integer = intNumColumns - 1  ' Maximum number of columns.

            '  Delete existing DataSourceColumns rows, in a transaction
            '  that keeps them unless the new ones are all written.
            '---------------------------------------------------------
            Dim blnExists As Boolean
            cmdDB1.Transaction = cnnDB1.BeginTransaction()
            cmdDB1.CommandText = "DELETE FROM DataSourceColumns WHERE DataSourceID = '" & strDataSourceID & "'"
            cmdDB1.ExecuteNonQuery()

            '  Look up the data source data provider name.
            '---------------------------------------------
            Dim strDataProviderName As String
            cmdDB1.CommandText = "SELECT DataProviderName " & _
                "FROM DataProvider WHERE DataProviderID='" & intDataProviderID & "'"
            drDB = cmdDB1.ExecuteReader()
            drDB.Read()
            strDataProviderName = CStr(drDB("DataProviderName"))
            drDB.Close()

            '  Open the Data Source database.
            '--------------------------------
            Dim cmdDB2 As IDbCommand
            GetDataObjects(strDataProviderName, cnnDB2, cmdDB2, "?")
            cnnDB2.ConnectionString = strConnectionString
            cnnDB2.Open()

            cmdDB2.Connection = cnnDB2
            Dim drDB2 As IDataReader  ' For general database use.

            '  Loop through all table/view columns and match them
            '  against the data source columns.
            '----------------------------------------------------
            Dim intFieldCounter As Integer
            Dim intMatchedColumn As Integer
            Dim intDataSourceColumnCounter As Integer
            Dim strColumnDataType As String
            cmdDB2.CommandText = "SELECT * FROM " & strTableViewName & " WHERE 0=1"
            drDB2 = cmdDB2.ExecuteReader()
            drDB2.Read()
            For intFieldCounter = 0 To drDB2.FieldCount - 1

                '  Erase the old command if there was one.
                '-----------------------------------------
                sbSQL.Remove(0, sbSQL.Length)

                '  Write the INSERT INTO SQL statement.
                '--------------------------------------

                '  Write the column names SQL.
                '-----------------------------
                sbSQL.Append("INSERT INTO DataSourceColumns (DataSourceID,ColumnName,Description,DataType,IsCurrency,Decimals,Width,Heading,HasLookupList,ExampleValue1,ExampleValue2) ")

                '  Write the column values SQL.
                '------------------------------
                sbSQL.Append("VALUES (")

                '  Write the data source ID.
                '----------------------------
                sbSQL.Append("'" & strDataSourceID & "',")

                '  Write the column name.
                '------------------------
                sbSQL.Append("'" & Replace(drDB2.GetName(intFieldCounter), "'", "''") & "',")

                '  Check if the column is found in the data source
                '  columns table (for people keeping existing
                '  descriptions).
                '------------------------------------------------------
                blnExists = False
                For intDataSourceColumnCounter = 0 To intMaxColumnCounter
                    If LCase(drDB2.GetName(intFieldCounter)) = LCase(dscColumns(intDataSourceColumnCounter).ColumnName) Then
                        blnExists = True
                        intMatchedColumn = intDataSourceColumnCounter
                        Exit For
                    End If
                Next   ' intDataSourceColumnCounter

                If Not blnExists Then
                    '  This is a new column.  Write the description.
                    '-----------------------------------------------
                    sbSQL.Append("'" & Replace(drDB2.GetName(intFieldCounter), "'", "''") & "',")

                    '  Determine the data type.
                    '--------------------------
                    sbSQL.Append("'")
                    strColumnDataType = drDB2.GetFieldType(intFieldCounter).ToString
                    Select Case strColumnDataType
                        Case "System.String"
                            sbSQL.Append("A")
                        Case "System.DateTime"
                            sbSQL.Append("D")
                        Case Else
                            sbSQL.Append("N")
                    End Select

                    '  By default you can't tell if number columns
                    '  are currency.  Write no decimals.
                    '----------------------------------------------
                    sbSQL.Append("','N',0,")

                    '  Determine the default width from the data type.
                    '-------------------------------------------------
                    Select Case strColumnDataType
                        Case "System.String"
                            sbSQL.Append("150,")
                        Case Else
                            sbSQL.Append("75,")
                    End Select

                    '  Write the heading.
                    '--------------------
                    sbSQL.Append("'<BR>" & Replace(drDB2.GetName(intFieldCounter), "'", "''") & "',")

                    '  Write the HasLookupList column.
                    '---------------------------------
                    sbSQL.Append("'N',")

                    '  Determine the default example values from
                    '  the data type.
                    '----------------------------------------------------
                    Select Case strColumnDataType
                        Case "System.String"
                            sbSQL.Append("'Value1','Value2'")
                        Case "System.DateTime"
                            sbSQL.Append("'01/01/2003','02/01/2003'")
                        Case Else
                            sbSQL.Append("'1','2'")
                    End Select

                    '  Write the end of the SQL.
                    '---------------------------
                    sbSQL.Append(")")
                Else
                    '  This is a pre-existing column.
                    '--------------------------------
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).Description & "',")
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).DataType & "',")
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).IsCurrency & "',")
                    sbSQL.Append(dscColumns(intMatchedColumn).Decimals & ",")
                    sbSQL.Append(dscColumns(intMatchedColumn).Width & ",")
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).Heading & "',")
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).HasLookupList & "',")
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).ExampleValue1 & "',")
                    sbSQL.Append("'" & dscColumns(intMatchedColumn).ExampleValue2 & "'")

                    '  Write the end of the SQL.
                    '---------------------------
                    sbSQL.Append(")")
                End If

                '  Insert the row.
                '-----------------
                cmdDB1.CommandText = sbSQL.ToString()
                cmdDB1.ExecuteNonQuery()

            Next  ' intFieldCounter
            drDB2.Close()

            '  Write the calculated RecordCount column.
            '------------------------------------------

            '  Erase the old command if there was one.
            '-----------------------------------------
            sbSQL.Remove(0, sbSQL.Length)

            '  Write the column names SQL.
            '-----------------------------
            sbSQL.Append("INSERT INTO DataSourceColumns (DataSourceID,ColumnName,Description,DataType,IsCurrency,Decimals,Width,Heading,HasLookupList,ExampleValue1,ExampleValue2) ")

            '  Write the column values SQL.
            '------------------------------
            sbSQL.Append("VALUES (")
            sbSQL.Append("'" & strDataSourceID & "',")
            sbSQL.Append("'RecordCount','Record Count','N','N',0,50,'Record<BR>Count','N','1','2')")

            '  Insert the row.
            '-----------------
            cmdDB1.CommandText = sbSQL.ToString()
            cmdDB1.ExecuteNonQuery()

            '  Update the LastRefreshedDate.
            '-------------------------------
            UpdateDateTimeField(cmdDB1, strParameterString, "DataSource", "LastRefreshedDate", "DataSourceID = '" & strDataSourceID & "'", Now())
            cmdDB1.Transaction.Commit()

            '  Close the open database connections.
            '-------------------------------------
            cnnDB2.Close()
            cnnDB2.Dispose()
            cmdDB2.Dispose()

            cnnDB1.Close()
            cnnDB1.Dispose()
            cmdDB1.Dispose()

            '  Let the user know it was successful.
            '--------------------------------------
            Response.Write("<BR><B>The Columns have been refreshed for the Data Source '" & Server.HtmlEncode(strDataSourceName) & "'.</B>" & vbNewLine)
            Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Return to View/Edit Data Sources' ONCLICK=JavaScript:document.location.href='ViewEditDataSources.aspx';>")

            Exit Sub

        Catch exAbort As System.Threading.ThreadAbortException
            Throw

        Catch
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            '  Closing rolls back the deletion of the columns.
            If Not cnnDB2 Is Nothing Then cnnDB2.Close()
            If Not cnnDB1 Is Nothing Then cnnDB1.Close()
            Response.Clear()
            Server.Transfer("DisplayError.aspx")
            Exit Sub
        End Try

    End Sub

    '  Structure to store the column info.
    '-------------------------------------
    Public Structure dscStructure
        Dim ColumnName As String
        Dim Description As String
        Dim DataType As Char
        Dim IsCurrency As Char
        Dim Decimals As Integer
        Dim Width As Integer
        Dim Heading As String
        Dim HasLookupList As Char
        Dim ExampleValue1 As String
        Dim ExampleValue2 As String
    End Structure

End Class
