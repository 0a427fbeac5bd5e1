Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Configuration
Imports System.Text

Public Class FilterEditor
    Inherits System.Web.UI.Page

    Sub Main()
        Dim SQL As New StringBuilder("") ' sql statement
        Dim DB As IDbCommand ' database command object
        Dim dbConn As IDbConnection ' database connection object
        Dim rsData As IDataReader ' database recordset object
        Dim Marker As String ' the provider's parameter marker

        Dim UserID As String
        Dim UserName As String

        Dim DataSourceName As String
        Dim DataSourceID As String

        Dim FilterID As String

        Dim ReinitFilterRequired As Boolean ' flag indicating if the filter needs to be reset

        Dim i As Integer
        Dim j As Integer


        Try

            If Session("User.UserID") = "" Then
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            ' create a new database connection and command object
            Call GetDataObjects(ApplicationDataProviderName, dbConn, DB, Marker)

            ' set the database connection's connection string
            dbConn.ConnectionString = ApplicationConnectionString

            ' open th database connection
            dbConn.Open()

            ' set the command object's connection to the opened connection
            DB.Connection = dbConn

            ' get the parameters of this request, starting with the data source ID
            DataSourceID = Request.QueryString("DataSourceID")

            ' a data source ID must be passed to this routine, so if we don't have one grab the
            ' data source that was selected last in the session
            If DataSourceID = "" Then DataSourceID = Session("LastDataSourceID")

            ' a filter ID will also be passed as a parameter.  If this parameter is passed then we need
            ' to figure out if this filter is a 'shared' filter or one that the current user has ownership
            ' of.  The user ID will be passed as a parameter when we are editing a 'shared' filter.
            If Request.QueryString("FilterType") <> "B" Then
                UserID = Session("User.UserID")
                FilterID = Request.QueryString("FilterID")

                ' if no filter ID is passed to this routine then we have a new filter, so grab the last
                ' filter ID that was selected
                If FilterID = "" Then FilterID = Session("LastFilterID")
            Else
                ' only an administrator edits the base filters of the users
                If Session("User.SecurityLevel") <> "A" Then Throw New UnauthorizedAccessException("You do not have permissions to access this page.")
                UserID = Request.QueryString("UserID")

                ' get the Data Source Name that we will need later
                SQL.Remove(0, SQL.Length)
                SQL.Append("SELECT DataSourceName FROM DataSource WHERE DataSourceID='" & SqlQuote(DataSourceID) & "'")
                DB.CommandText = SQL.ToString()

                ' create a database data reader object and execute the SQL statement
                rsData = DB.ExecuteReader()
                rsData.Read()
                DataSourceName = rsData("DataSourceName")
                rsData.Close()

                SQL.Remove(0, SQL.Length)
                SQL.Append("SELECT FilterID FROM Filter WHERE UserID='" & SqlQuote(UserID) & "' AND DataSourceID='" & SqlQuote(DataSourceID) & "' AND FilterType='B'")
                DB.CommandText = SQL.ToString()

                ' create a database data reader object and execute the SQL statement
                rsData = DB.ExecuteReader()

                If rsData.Read() Then
                    FilterID = rsData("FilterID")
                Else
                    FilterID = GenerateGUID()
                    rsData.Close()
                    DB.CommandText = "INSERT INTO Filter (FilterID,UserID,DataSourceID,FilterName,FilterType) VALUES ('" & SqlQuote(FilterID) & "','" & SqlQuote(UserID) & "','" & SqlQuote(DataSourceID) & "','Base Filter','B')"
                    DB.ExecuteNonQuery()
                End If
                rsData.Close()

            End If

            DB.CommandText = "SELECT Name FROM Users WHERE UserID='" & SqlQuote(UserID) & "'"
            rsData = DB.ExecuteReader()
            rsData.Read()
            UserName = rsData("Name")
            rsData.Close()

            Response.Write("userID = '" & MakeJSText(UserID) & "';" & vbCrLf)
            Response.Write("userName = '" & MakeJSText(UserName) & "';" & vbCrLf)

            ' initialize the data source list
            If Request.QueryString("FilterType") <> "B" Then
                SQL.Remove(0, SQL.Length)

                ' don't select any data sources the current user cannot see
                If Session("User.AccessAllDataSources") = "Y" Then
                    SQL.Append("SELECT DataSourceID,DataSourceName FROM DataSource ORDER BY DataSourceName")
                Else
                    SQL.Append("SELECT uds.DataSourceID,ds.DataSourceName FROM UserDataSource uds INNER JOIN DataSource ds ON uds.DataSourceID = ds.DataSourceID WHERE uds.UserID = " & AddSQLParameter(DB, Marker, Session("User.UserID")) & " ORDER BY ds.DataSourceName")
                End If

                DB.CommandText = SQL.ToString()

                ' create a database data reader object and execute the SQL statement
                rsData = DB.ExecuteReader()

                Response.Write("function initDataSourceList()" & vbCrLf)
                Response.Write("{" & vbCrLf)
                i = 0
                Dim DataSourceFound As Boolean = False
                Do While rsData.Read()
                    If (DataSourceID = "") And (i = 0) Then
                        DataSourceID = rsData("DataSourceID")
                    End If
                    If DataSourceID = rsData("DataSourceID") Then DataSourceFound = True
                    Response.Write("dataSourceIDList[" & CStr(i) & "] = '" & MakeJSText(rsData("DataSourceID")) & "';" & vbCrLf)
                    Response.Write("dataSourceNameList[" & CStr(i) & "] = '" & MakeJSText(rsData("DataSourceName")) & "';" & vbCrLf)
                    i = i + 1
                Loop
                ' a data source that the user may not see shows no columns
                If Not DataSourceFound Then DataSourceID = ""
                Response.Write("dataSourceID = '" & MakeJSText(DataSourceID) & "';" & vbCrLf)
                Response.Write("}" & vbCrLf)
                rsData.Close()
                DB.Parameters.Clear()
            Else
                Response.Write("function initDataSourceList()" & vbCrLf)
                Response.Write("{" & vbCrLf)
                Response.Write("dataSourceIDList[0] = '" & MakeJSText(DataSourceID) & "';" & vbCrLf)
                Response.Write("dataSourceNameList[0] = '" & MakeJSText(DataSourceName) & "';" & vbCrLf)
                Response.Write("dataSourceID = '" & MakeJSText(DataSourceID) & "';" & vbCrLf)
                Response.Write("}" & vbCrLf)
            End If

            ' continue initializing the data source list by retrieving the data source columns
            SQL.Remove(0, SQL.Length)
            SQL.Append("SELECT * FROM DataSourceColumns WHERE DataSourceID='" & SqlQuote(DataSourceID) & "' ORDER BY Description")
            DB.CommandText = SQL.ToString()

            ' create a database data reader object and execute the SQL statement
            rsData = DB.ExecuteReader()

            ' initialize the field list array
            Dim fld() As String
            i = 0

            Response.Write("function initFieldList()" & vbCrLf)
            Response.Write("{" & vbCrLf)
            Do While rsData.Read()
                ' resize the field list array
                ReDim Preserve fld(i)

                fld(i) = rsData("ColumnName")

                Response.Write("fieldList[" & CStr(i) & "] = '" & MakeJSText(rsData("Description")) & "';" & vbCrLf)
                Response.Write("fieldNames[" & CStr(i) & "] = '" & MakeJSText(rsData("ColumnName")) & "';" & vbCrLf)
                Response.Write("fieldHeading[" & CStr(i) & "] = '" & MakeJSText(rsData("Heading")) & "';" & vbCrLf)
                Response.Write("fieldType[" & CStr(i) & "] = '" & MakeJSText(rsData("DataType")) & "';" & vbCrLf)
                Response.Write("fieldWidths[" & CStr(i) & "] = " & rsData("Width") & ";" & vbCrLf)

                Select Case rsData("DataType")
                    Case "A", "D"
                        Response.Write("fieldAlignment[" & CStr(i) & "] = 'LEFT';" & vbCrLf)
                        Response.Write("fieldCanGroupBy[" & CStr(i) & "] = true;" & vbCrLf)
                        Response.Write("fieldCanTotal[" & CStr(i) & "] = false;" & vbCrLf)
                        Response.Write("fieldExamples[" & CStr(i) & "] = new Array('" & MakeJSText(rsData("ExampleValue1")) & "','" & MakeJSText(rsData("ExampleValue2")) & "','');" & vbCrLf)
                    Case "N"
                        Response.Write("fieldAlignment[" & CStr(i) & "] = 'RIGHT';" & vbCrLf)
                        Response.Write("fieldCanGroupBy[" & CStr(i) & "] = false;" & vbCrLf)
                        Response.Write("fieldCanTotal[" & CStr(i) & "] = true;" & vbCrLf)
                        Response.Write("fieldExamples[" & CStr(i) & "] = new Array('" & MakeJSText(rsData("ExampleValue1")) & "','" & MakeJSText(rsData("ExampleValue2")) & "','');" & vbCrLf)
                End Select

                If rsData("HasLookupList") = "Y" Then
                    Response.Write("fieldHasLookupList[" & CStr(i) & "] = true;" & vbCrLf)
                Else
                    Response.Write("fieldHasLookupList[" & CStr(i) & "] = false;" & vbCrLf)
                End If

                Response.Write("fieldLookupValues[" & CStr(i) & "] = new Array();" & vbCrLf)

                i = i + 1
            Loop

            j = i - 1 ' setting j equal to the upper bound of the field array

            Response.Write("}" & vbCrLf)
            rsData.Close()

            If Request.QueryString("FilterType") <> "B" Then
                Dim FilterFound As Boolean = False

                ' now fetch the filter list for the current user and selected data source
                SQL.Remove(0, SQL.Length)
                SQL.Append("SELECT FilterID,FilterName FROM Filter WHERE UserID=" & AddSQLParameter(DB, Marker, Session("User.UserID")) & " AND DataSourceID='" & SqlQuote(DataSourceID) & "' AND FilterType='U' ORDER BY FilterName")
                DB.CommandText = SQL.ToString()

                ' create a database data reader object and execute the SQL statement
                rsData = DB.ExecuteReader()

                Response.Write("function initFilterList()" & vbCrLf)
                Response.Write("{" & vbCrLf)

                ' initialize the first item in the filter list object
                Response.Write("filterIDList[0] = 'NEW';" & vbCrLf) ' this 'empty' item indicates that a filter is not selected
                Response.Write("filterNameList[0] = '(New Filter)';" & vbCrLf)

                i = 1
                Do While rsData.Read()
                    Response.Write("filterIDList[" & CStr(i) & "] = '" & MakeJSText(rsData("FilterID")) & "';" & vbCrLf)
                    Response.Write("filterNameList[" & CStr(i) & "] = '" & MakeJSText(rsData("FilterName")) & "';" & vbCrLf)
                    i = i + 1
                    If FilterID = rsData("FilterID") Then
                        FilterFound = True
                    End If
                Loop

                Response.Write("}" & vbCrLf)
                Response.Write(vbCrLf)
                rsData.Close()
                DB.Parameters.Clear()

                If FilterFound = False Then
                    FilterID = ""
                End If
            End If

            If FilterID <> "" Then
                SQL.Remove(0, SQL.Length)
                SQL.Append("SELECT * FROM Filter WHERE FilterID='" & SqlQuote(FilterID) & "' AND UserID='" & SqlQuote(UserID) & "'")
                DB.CommandText = SQL.ToString()

                ' create a database data reader object and execute the SQL statement
                rsData = DB.ExecuteReader()

                If rsData.Read() Then
                    ' we need to get the filter info out before we execute the select statement that
                    ' retrieves the filter columns
                    If rsData("FilterType") = "B" Then
                        Response.Write("function initFilterList()" & vbCrLf)
                        Response.Write("{" & vbCrLf)

                        ' initialize the first item in the filter list object
                        Response.Write("filterIDList[0] = '" & MakeJSText(FilterID) & "';" & vbCrLf)
                        Response.Write("filterNameList[0] = '" & MakeJSText(rsData("FilterName")) & "';" & vbCrLf)

                        Response.Write("}" & vbCrLf)
                        Response.Write(vbCrLf)
                    End If

                    Response.Write("function initFilter()" & vbCrLf)
                    Response.Write("{" & vbCrLf)

                    ReinitFilterRequired = False

                    Response.Write("filterName = '" & MakeJSText(rsData("FilterName")) & "';" & vbCrLf)
                    Response.Write("filterID = '" & MakeJSText(rsData("FilterID")) & "';" & vbCrLf)
                    Response.Write("filterType = '" & MakeJSText(rsData("FilterType")) & "';" & vbCrLf)

                    rsData.Close()

                    SQL.Remove(0, SQL.Length)
                    SQL.Append("SELECT fd.* FROM FilterDetail fd INNER JOIN DataSourceColumns dsc ON (dsc.DataSourceID = '" & SqlQuote(DataSourceID) & "' AND dsc.ColumnName = fd.ColumnName) WHERE fd.FilterID='" & SqlQuote(FilterID) & "' ORDER BY fd.FilterNumber")
                    DB.CommandText = SQL.ToString()

                    ' create a database data reader object and execute the SQL statement
                    rsData = DB.ExecuteReader()

                    Dim FieldIndex As Integer
                    i = 0
                    Do While rsData.Read()
                        i = i + 1
                        Response.Write("filterConjunction[" & CStr(i - 1) & "] = '" & MakeJSText(rsData("Conjunction")) & "';" & vbCrLf)
                        ' get the index of the field from the data source that matches the field in the filter, if one is found.
                        If j > 0 Then
                            FieldIndex = 0
                            For k As Integer = 0 To j
                                If fld(k) = rsData("ColumnName") Then
                                    FieldIndex = k
                                    Exit For
                                End If
                            Next
                        End If
                        Response.Write("filterField[" & CStr(i - 1) & "] = fieldList[" & CStr(FieldIndex) & "];" & vbCrLf)
                        Response.Write("filterFieldIndex[" & CStr(i - 1) & "] = " & CStr(FieldIndex) & ";" & vbCrLf)
                        Response.Write("filterOperator[" & CStr(i - 1) & "] = '" & MakeJSText(rsData("Operator")) & "';" & vbCrLf)
                        Response.Write("filterParameters[" & CStr(i - 1) & "] = '" & MakeJSText(rsData("Parameters")) & "';" & vbCrLf)
                    Loop

                    Response.Write("numFilters = " & Trim(Format(i, "#0")) & ";" & vbCrLf & vbCrLf)
                Else
                    ReinitFilterRequired = True
                End If

                rsData.Close()

            Else
                ReinitFilterRequired = True
            End If

            ' initialize a filter here in case there was a problem retrieving a saved filter
            If ReinitFilterRequired = True Then
                Response.Write("function initFilter()" & vbCrLf)
                Response.Write("{" & vbCrLf)
                Response.Write("filterName = '(untitled)';" & vbCrLf)
                Response.Write("filterType = 'U';" & vbCrLf)
                Response.Write("filterID = 'NEW';" & vbCrLf)
                Response.Write("filterConjunction[0] = '';" & vbCrLf)
                Response.Write("filterField[0] = fieldList[0];" & vbCrLf)
                Response.Write("filterFieldIndex[0] = 0;" & vbCrLf)
                Response.Write("filterOperator[0] = operatorList[4];" & vbCrLf)
                Response.Write("filterParameters[0] = 'Value1';" & vbCrLf)
                Response.Write("numFilters = 1;" & vbCrLf & vbCrLf)
            End If

            Response.Write("}" & vbCrLf & vbCrLf)

            ' close the database connection
            dbConn.Close()

            rsData = Nothing
            DB.Dispose()
            dbConn.Dispose()

        Catch
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            If Not dbConn Is Nothing Then dbConn.Close()
            Response.Clear()
            Server.Execute("DisplayError.aspx")
            Exit Sub
        End Try

    End Sub

    Sub WriteOutMainMenu()
        WriteMainMenu(Request, Response, Session)
    End Sub

    ' doubles single quotes so a value can be placed inside a quoted SQL literal
    Private Function SqlQuote(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

End Class
