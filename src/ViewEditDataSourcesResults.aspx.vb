''' <summary>
''' Handles the post from the data source edit form and saves it to the application database. The
''' user must be logged on and have security level "A". When SubmitType is "Main", the page checks
''' the table/view name and then updates the DataSource row. When SubmitType is "Columns", it loops
''' over numbered form fields and updates one DataSourceColumns row per index. Free-text values pass
''' through SqlText before they go into the SQL. Any exception sends the page to DisplayError.aspx,
''' with the error details stored in the session.
''' </summary>
Public Class ViewEditDataSourcesResults
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal, e.g. O'Brien
    ''' becomes O''Brien.
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

    Public Sub Main()
        Dim oAppDBCmd As IDbCommand
        Dim oAppDBConn As IDbConnection
        Try

            Dim iRow As Integer
            Dim iColCount As Integer
            Dim sDSID, sDataSourceName As String
            Dim sConnStr, sTVName, sDPID, sSubmitType As String
            Dim iDecimals, iWidth As Integer
            Dim sHeading, sColName, sDescription, sDataType, sIsCurrency, sHLL As String
            Dim sExV1, sExV2, sOnline As String

            ' A user who is not logged on gets the Logon page instead of this one, with any
            ' buffered output cleared first.
            If Session("User.UserID") = "" Then
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If
            ' Any other security level stops here with a message, before the database is opened.
            If Session("User.SecurityLevel") <> "A" Then
                Response.Write("<BR><BR><B>You don't have permissions to access this page.</B>")
                Exit Sub
            End If

            WriteMainMenu(Request, Response, Session)

            Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD CLASS=Header>VIEW/EDIT DATA SOURCES</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)
            Response.Write("<BR>" & vbCrLf)

            ' The table/view name goes into the data source's SQL, so it must be a name.
            If Request.Form("SubmitType") = "Main" And Not IsTableViewName(Request.Form("TableViewName")) Then
                ' The name is HTML-encoded before it is echoed back, and the sub exits before any
                ' connection exists, so nothing is written.
                Response.Write("<BR><B>The Table/View Name " & Server.HtmlEncode(Request.Form("TableViewName")) & " is not a valid name. &nbsp;The Data Source was not updated.</B>")
                Exit Sub
            End If

            ' The connection has to be opened and attached to the command before either branch
            ' below calls ExecuteNonQuery.
            GetDataObjects(ApplicationDataProviderName, oAppDBConn, oAppDBCmd, "?")
            oAppDBConn.ConnectionString = ApplicationConnectionString
            oAppDBConn.Open()
            oAppDBCmd.Connection = oAppDBConn

            sDSID = Request.Form("DataSourceID")
            sDataSourceName = Request.Form("DataSourceName")
            sSubmitType = Request.Form("SubmitType")

            ' If SubmitType matches neither branch, no row is changed, but the success message is
            ' still written.
            If sSubmitType = "Main" Then

                sDPID = Request.Form("DataProviderID")
                sTVName = Request.Form("TableViewName")
                sConnStr = Request.Form("ConnectionString")
                ' An unchecked checkbox is left out of the post, so an empty value is stored as
                ' 'N'.
                If Request.Form("IsOnline") = "" Then
                    sOnline = "N"
                Else
                    sOnline = "Y"
                End If

                oAppDBCmd.CommandText = "UPDATE DataSource SET DataProviderID='" & SqlText(sDPID) & "',TableViewName='" & SqlText(sTVName) & "',ConnectionString='" & SqlText(sConnStr) & "',IsOnline='" & sOnline & "' " & _
                                            "WHERE DataSourceID = '" & SqlText(sDSID) & "'"
                oAppDBCmd.ExecuteNonQuery()

            ElseIf sSubmitType = "Columns" Then

                ' Indices 0 through NumColumns inclusive are read, e.g. NumColumns 3 processes
                ' rows 0, 1, 2 and 3; a non-numeric count makes CInt throw.
                iColCount = CInt(Request.Form("NumColumns"))
                For iRow = 0 To iColCount
                    ' Each column's fields are named with a prefix plus the row index, e.g.
                    ' dscColumnName2.
                    sColName = Request.Form("dscColumnName" & Trim(iRow.ToString))

                    sDescription = Request.Form("dscDescription" & iRow)
                    If Trim(sDescription) = "" Then sDescription = sColName
                    sDataType = Request.Form("dscDataType" & iRow)
                    sIsCurrency = Request.Form("dscIsCurrency" & iRow)
                    ' Decimals is clamped to 0..9 (12 becomes 9), and width to 10..999 (5 becomes
                    ' 10).
                    iDecimals = CInt(Request.Form("dscDecimals" & iRow))
                    If iDecimals < 0 Then iDecimals = 0
                    If iDecimals > 9 Then iDecimals = 9
                    iWidth = CInt(Request.Form("dscWidth" & iRow))
                    If iWidth < 10 Then iWidth = 10
                    If iWidth > 999 Then iWidth = 999
                    ' The "@!@" marker in a posted heading is stored as an HTML line break, and a
                    ' blank heading falls back to the column name.
                    sHeading = Replace(Request.Form("dscHeading" & iRow), "@!@", "<BR>")
                    If Trim(sHeading) = "" Then sHeading = sColName
                    sHLL = Request.Form("dscHasLookupList" & iRow)
                    sExV1 = Request.Form("dscExampleValue1" & iRow)
                    sExV2 = Request.Form("dscExampleValue2" & iRow)
                    ' Blank example values get defaults for types A, D and N, and N also replaces
                    ' non-numeric entries. Any other type keeps what was posted.
                    Select Case sDataType
                        Case "A"
                            If Trim(sExV1) = "" Then sExV1 = "Value1"
                            If Trim(sExV2) = "" Then sExV2 = "Value2"
                        Case "D"
                            If Trim(sExV1) = "" Then sExV1 = "01/01/2003"
                            If Trim(sExV2) = "" Then sExV2 = "02/01/2003"
                        Case "N"
                            If Trim(sExV1) = "" Then
                                sExV1 = "1"
                            End If
                            If Trim(sExV2) = "" Then
                                sExV2 = "2"
                            End If
                            If Not IsNumeric(sExV1) Then
                                sExV1 = "1"
                            End If
                            If Not IsNumeric(sExV2) Then
                                sExV2 = "2"
                            End If
                    End Select

                    ' Decimals and Width are integers, so they go in unquoted. A row is matched on
                    ' data source ID plus column name, and if nothing matches, zero rows change
                    ' without an error.
                    oAppDBCmd.CommandText = "UPDATE DataSourceColumns SET Description='" & SqlText(sDescription) & "',DataType='" & SqlText(sDataType) & "',IsCurrency='" & SqlText(sIsCurrency) & "',Decimals=" & iDecimals & ",Width=" & iWidth & ",Heading='" & SqlText(sHeading) & "',HasLookupList='" & SqlText(sHLL) & "',ExampleValue1='" & SqlText(sExV1) & "',ExampleValue2='" & SqlText(sExV2) & "' " & _
                                            "WHERE DataSourceID='" & SqlText(sDSID) & "' AND ColumnName='" & SqlText(sColName) & "'"

                    oAppDBCmd.ExecuteNonQuery()

                Next

            End If

            ' This cleanup runs only on the success path; the Catch block closes the connection
            ' itself.
            oAppDBConn.Close()
            oAppDBCmd.Dispose()
            oAppDBConn.Dispose()

            Response.Write("<BR><B>Data Source '" & Server.HtmlEncode(sDataSourceName) & "' has been updated.</B>")
            Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Return to View/Edit Data Sources' ONCLICK=JavaScript:document.location.href='ViewEditDataSources.aspx';>")

        Catch
            ' The error details are copied into the session before DisplayError.aspx is rendered
            ' in place of this page's output.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            ' The connection is Nothing if the failure came before GetDataObjects.
            If Not oAppDBConn Is Nothing Then oAppDBConn.Close()
            Response.Clear()
            Server.Execute("DisplayError.aspx")
            Exit Sub
        End Try
    End Sub
End Class
