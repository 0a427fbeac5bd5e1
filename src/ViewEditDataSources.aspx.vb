' Renders an administrator-only page for browsing and editing data source definitions. Main first
' checks the session for a logged-on administrator, then writes the main menu and a header, and
' opens one connection to the application database. What follows depends on whether a DataSourceID
' was posted. Without one, it lists every data source in a selection list whose form posts back to
' this same page. With one, it writes two forms that post to ViewEditDataSourcesResults.aspx: one
' for the source's own settings and one for its column definitions. A single command is reused for
' every query, so each reader is closed before the next ExecuteReader, and any exception replaces
' the partial output with DisplayError.aspx.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class ViewEditDataSources
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the whole response in one pass. The posted DataSourceID field alone picks the branch:
    ''' empty shows the list, anything else shows the edit forms for that ID.
    ''' </summary>
    Sub Main()

        Dim objConnection As IDbConnection
        Dim objCommand As IDbCommand
        Dim objDataReader As IDataReader

        Dim strConnectionString As String
        Dim strDataProviderID As String
        Dim strDataSourceID As String
        Dim strDataSourceName As String
        Dim strIsOnline As String
        Dim strTableViewName As String
        Dim intCount As Integer

        Dim intNumColumnRecords As Integer

        Try

            'If user is not logged on then show Logon.aspx
            If Session("User.UserID") = "" Then
                ' Clear discards anything already buffered so the logon page renders alone;
                ' Server.Execute returns afterwards, so Exit Sub is what stops this page adding
                ' output. Under VB comparison rules a missing session value also equals "" in the
                ' test above.
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            'If user is not admin then block them
            If Session("User.SecurityLevel") <> "A" Then
                ' A non-administrator gets only this message, with no menu or header.
                Response.Write("<BR><BR><B>You do not have permissions to access this page.</B>")
                Exit Sub
            End If

            WriteMainMenu(Request, Response, Session)

            Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            ' The same test as the branch below decides between the plural and singular header.
            If Request.Form("DataSourceID") = "" Then
                Response.Write("<TD CLASS=Header>VIEW/EDIT DATA SOURCES</TD>" & vbCrLf)
            Else
                Response.Write("<TD CLASS=Header>VIEW/EDIT DATA SOURCE</TD>" & vbCrLf)
            End If
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)
            Response.Write("<BR>" & vbCrLf)

            ' objConnection and objCommand are used right after this call, so GetDataObjects must
            ' leave both set for the configured provider; the command is bound once and reused by
            ' every query on this page.
            GetDataObjects(ApplicationDataProviderName, objConnection, objCommand, "?")
            objConnection.ConnectionString = ApplicationConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection


            'If a Data Source was not selected then list 'em all
            If Request.Form("DataSourceID") = "" Then

                Try

                    ' Every data source, sorted by name, becomes one option in the list.
                    objCommand.CommandText = "SELECT DataSourceID,DataSourceName,IsOnline FROM DataSource ORDER BY DataSourceName"
                    objDataReader = objCommand.ExecuteReader

                    Response.Write("<FORM NAME=frm METHOD=POST ACTION='ViewEditDataSources.aspx'>" & vbCrLf)
                    Response.Write("<TABLE BORDER=0 CELLSPACING=0>" & vbCrLf)
                    Response.Write("<TR><TD CLASS=WhiteFontNavyBG WIDTH=500 ALIGN=LEFT>&nbsp;<B>Select a Data Source to View/Edit:</B></TD></TR>" & vbCrLf)
                    Response.Write("<TR><TD><SELECT NAME=DataSourceID SIZE=20 STYLE='width:500px'>" & vbCrLf)

                    ' Starting at 1 lets the first option be marked SELECTED, so clicking the
                    ' button straight away still posts an ID. After the loop intCount is one more
                    ' than the rows written, so it is still 1 only when the table is empty.
                    intCount = 1
                    Do While objDataReader.Read
                        ' Any IsOnline value other than Y gets the RedFont class, but only N also
                        ' gets the "(Not Online)" suffix below.
                        If objDataReader("IsOnline") = "Y" Then
                            ' Appending "" turns a database null into an empty string before it is
                            ' encoded.
                            Response.Write("<OPTION VALUE='" & Server.HtmlEncode(objDataReader("DataSourceID") & "") & "'")
                        Else
                            Response.Write("<OPTION CLASS=RedFont VALUE='" & Server.HtmlEncode(objDataReader("DataSourceID") & "") & "'")
                        End If
                        If intCount = 1 Then Response.Write(" SELECTED")
                        Response.Write(">" & Server.HtmlEncode(objDataReader("DataSourceName") & ""))
                        If objDataReader("IsOnline") = "N" Then Response.Write("  &nbsp;(Not Online)")
                        Response.Write("</OPTION>")
                        intCount = intCount + 1
                    Loop

                    Response.Write("</SELECT></TD></TR>" & vbCrLf)
                    Response.Write("<TR><TD>&nbsp;</TD></TR>" & vbCrLf)
                    Response.Write("<TR><TD ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button ")
                    ' With no rows (intCount still 1) the button is disabled, since the empty list
                    ' has nothing to post.
                    If intCount = 1 Then Response.Write(" DISABLED")
                    ' Submitting posts the chosen DataSourceID back to this page, which then takes
                    ' the edit branch.
                    Response.Write(" VALUE='View/Edit Data Source' onClick=document.frm.submit()></TD></TR>" & vbCrLf)
                    Response.Write("</TABLE>" & vbCrLf)
                    Response.Write("</FORM>" & vbCrLf)

                    objDataReader.Close()
                    objConnection.Close()
                Catch
                    ' The reader is Nothing if ExecuteReader itself threw, hence the check before
                    ' closing it.
                    If Not objDataReader Is Nothing AndAlso objDataReader.IsClosed = False Then objDataReader.Close()
                    objDataReader = Nothing
                    objConnection.Close()
                    ' the error page tells of the error, in place of a partial list
                    Throw
                End Try

                ' The connection is closed above. CleanUp still runs the common cleanup, including
                ' disposing the command.
                GoTo CleanUp

            End If


            ' From here on the posted ID is known to be non-empty.
            strDataSourceID = Request.Form("DataSourceID")

            Response.Write("<FORM NAME=frm METHOD=POST ACTION='ViewEditDataSourcesResults.aspx'>" & vbCrLf)
            Response.Write("<TABLE BORDER=0 CELLSPACING=0>" & vbCrLf)

            'Get this data source's details from the DB and display in the form
            objCommand.CommandText = "SELECT * FROM DataSource WHERE DataSourceID = '" & Replace(strDataSourceID, "'", "''") & "'"
            ' The ID is placed inside the SQL text with each single quote doubled, so an ID such
            ' as a'b is sent as 'a''b'.
            objDataReader = objCommand.ExecuteReader
            ' Only the first matching row is read. If there is none, the open table and form tags
            ' are closed before jumping to CleanUp.
            If Not objDataReader.Read() Then
                ' e.g. deleted by another administrator meanwhile
                Response.Write("</TABLE></FORM><BR><B>Data Source ID '" & Server.HtmlEncode(strDataSourceID) & "' does not exist.</B>")
                objDataReader.Close()
                GoTo CleanUp
            End If
            ' These fields are assigned without appending "", so a null in any of them raises an
            ' error, which the outer Catch turns into the error page.
            strDataSourceName = objDataReader("DataSourceName")
            strDataProviderID = objDataReader("DataProviderID")
            strTableViewName = objDataReader("TableViewName")
            strConnectionString = objDataReader("ConnectionString")
            strIsOnline = objDataReader("IsOnline")
            ' The reader must be closed before the same command runs the provider query.
            objDataReader.Close()

            Response.Write("<TR><TD>&nbsp;<B>Data Source Name:</B></TD><TD STYLE='width:500'><B>" & Server.HtmlEncode(strDataSourceName) & "</B></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD>&nbsp;<B>Data Provider:</B></TD><TD STYLE='width:500'><SELECT NAME=DataProviderID STYLE='width:350px'>")
            ' Providers are listed by description, each showing its name in brackets.
            objCommand.CommandText = "SELECT DataProviderID,DataProviderName,DataProviderDescription FROM DataProvider ORDER BY DataProviderDescription"
            objDataReader = objCommand.ExecuteReader
            Do While objDataReader.Read
                Response.Write("<OPTION VALUE='" & Server.HtmlEncode(objDataReader("DataProviderID") & "") & "'")
                ' The option whose ID equals the stored provider is preselected. If none matches,
                ' the browser shows and posts the first option.
                If objDataReader("DataProviderID") = strDataProviderID Then Response.Write(" SELECTED")
                Response.Write(">" & Server.HtmlEncode(objDataReader("DataProviderDescription") & "") & " (" & Server.HtmlEncode(objDataReader("DataProviderName") & "") & ")</OPTION>")
            Loop
            objDataReader.Close()
            Response.Write("</SELECT></TD><TD STYLE='width:10'>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            ' Stored values are HTML-encoded so that markup characters in them appear as text
            ' inside the attribute.
            Response.Write("<TR><TD STYLE='width:150'>&nbsp;<B>Table/View Name:</B></TD><TD><INPUT NAME=TableViewName MAXLENGTH=255 STYLE='width:350' VALUE='" & Server.HtmlEncode(strTableViewName) & "'></B></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD STYLE='width:150'>&nbsp;<B>Connection String:</B></TD><TD><INPUT NAME=ConnectionString MAXLENGTH=255 STYLE='width:500' VALUE='" & Server.HtmlEncode(strConnectionString) & "'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD STYLE='width:150'>&nbsp;<B>Data Source Is Online:</B></TD><TD><INPUT TYPE=CHECKBOX NAME=IsOnline ")
            ' Browsers post an unchecked checkbox not at all, so the posted form carries IsOnline
            ' only when the box is checked.
            If strIsOnline = "Y" Then Response.Write(" CHECKED")
            Response.Write("></TD><TD>&nbsp;</TD></TR>")

            ' Both forms post the same DataSourceID and DataSourceName. SubmitType, 'Main' here
            ' and 'Columns' in frm2, tells the two submissions apart.
            Response.Write("<TR><TD COLSPAN=3>&nbsp;<INPUT TYPE=HIDDEN NAME=DataSourceID VALUE='" & Server.HtmlEncode(strDataSourceID) & "'><INPUT TYPE=HIDDEN NAME=DataSourceName VALUE='" & Server.HtmlEncode(strDataSourceName) & "'><INPUT TYPE=HIDDEN NAME=SubmitType VALUE='Main'></TD></TR>")
            Response.Write("<TR><TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=SubmitButton VALUE='Submit Changes' OnClick='submitForm();'> &nbsp;<INPUT TYPE=BUTTON CLASS=Button NAME=ResetButton VALUE='Reset Values' OnClick='document.frm.reset()'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=DeleteDataSourceButton VALUE='Delete Data Source' OnClick='deleteDataSource();'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")

            Response.Write("</TABLE></FORM><BR>")

            ' Column edits sit in a separate form, so they post without the settings fields above
            ' and vice versa.
            Response.Write("<FORM NAME=frm2 METHOD=POST ACTION='ViewEditDataSourcesResults.aspx'>" & vbCrLf)
            Response.Write("<TABLE BORDER=0 CELLSPACING=0>" & vbCrLf)

            'Get this table/viewname's column (field) definitions from the DB
            objCommand.CommandText = "SELECT * FROM DataSourceColumns WHERE DataSourceID='" & Replace(strDataSourceID, "'", "''") & "' ORDER BY ColumnName"
            objDataReader = objCommand.ExecuteReader
            ' The counter restarts at 0 and becomes the suffix of every field name in a row, e.g.
            ' dscColumnName0, dscDataType0 for the first column.
            intCount = 0
            Response.Write("<TR><TD CLASS=WhiteFontNavyBG STYLE='width:150'><B>Table/View<BR>Column Name</TD><TD CLASS=WhiteFontNavyBG STYLE='width:150'><B>Friendly<BR>Column Name</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:75'><B>Data<BR>Type</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:65'><BR><B>Currency?</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:60'><B>Num<BR>Decimals</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:60'><B>Display<BR>Width</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:150'><B>Column<BR>Heading</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:60'><B>Lookup<BR>List?</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:150'><BR><B>Example Value 1</B></TD><TD CLASS=WhiteFontNavyBG STYLE='width:150'><BR><B>Example Value 2</B></TD></TR>" & vbCrLf)
            Do While objDataReader.Read
                ' A row named RecordCount is skipped without using an index, so the suffixes stay
                ' contiguous.
                If objDataReader("ColumnName") <> "RecordCount" Then
                    Response.Write("<TR>")
                    Response.Write("<TD><INPUT TYPE=HIDDEN NAME=dscColumnName" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("ColumnName") & "") & "'><B>" & Server.HtmlEncode(objDataReader("ColumnName") & "") & "</B></TD>")
                    Response.Write("<TD><INPUT TYPE=TEXT MAXLENGTH=50 STYLE='width:140' NAME=dscDescription" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("Description") & "") & "'></TD>")
                    Response.Write("<TD><SELECT NAME=dscDataType" & intCount & ">")
                    Response.Write("<OPTION VALUE='A'")
                    ' A stored DataType other than A, D or N leaves no option selected, so the
                    ' browser shows and posts Alpha. The Yes/No selects below behave the same way.
                    If objDataReader("DataType") = "A" Then Response.Write(" SELECTED")
                    Response.Write(">Alpha</OPTION>")
                    Response.Write("<OPTION VALUE='D'")
                    If objDataReader("DataType") = "D" Then Response.Write(" SELECTED")
                    Response.Write(">Date</OPTION>")
                    Response.Write("<OPTION VALUE='N'")
                    If objDataReader("DataType") = "N" Then Response.Write(" SELECTED")
                    Response.Write(">Numeric</OPTION>")
                    Response.Write("</SELECT></TD>")
                    Response.Write("<TD><SELECT NAME=dscIsCurrency" & intCount & ">")
                    Response.Write("<OPTION VALUE='Y'")
                    If objDataReader("IsCurrency") = "Y" Then Response.Write(" SELECTED")
                    Response.Write(">Yes</OPTION>")
                    Response.Write("<OPTION VALUE='N'")
                    If objDataReader("IsCurrency") = "N" Then Response.Write(" SELECTED")
                    Response.Write(">No</OPTION>")
                    Response.Write("</SELECT></TD>")
                    ' MAXLENGTH limits Decimals to one character and Width to three, but only in
                    ' the browser.
                    Response.Write("<TD><INPUT TYPE=TEXT MAXLENGTH=1 STYLE='width:30' NAME=dscDecimals" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("Decimals") & "") & "'></TD>")
                    Response.Write("<TD><INPUT TYPE=TEXT MAXLENGTH=3 STYLE='width:30' NAME=dscWidth" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("Width") & "") & "'></TD>")
                    Response.Write("<TD><INPUT TYPE=TEXT MAXLENGTH=50 STYLE='width:145' NAME=dscHeading" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("Heading") & "") & "'></TD>")
                    Response.Write("<TD><SELECT NAME=dscHasLookupList" & intCount & ">")
                    Response.Write("<OPTION VALUE='Y'")
                    If objDataReader("HasLookupList") = "Y" Then Response.Write(" SELECTED")
                    Response.Write(">Yes</OPTION>")
                    Response.Write("<OPTION VALUE='N'")
                    If objDataReader("HasLookupList") = "N" Then Response.Write(" SELECTED")
                    Response.Write(">No</OPTION>")
                    Response.Write("</SELECT></TD>")
                    Response.Write("<TD><INPUT TYPE=TEXT MAXLENGTH=50 STYLE='width:145' NAME=dscExampleValue1" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("ExampleValue1") & "") & "'></TD>")
                    Response.Write("<TD><INPUT TYPE=TEXT MAXLENGTH=50 STYLE='width:145' NAME=dscExampleValue2" & intCount & " VALUE='" & Server.HtmlEncode(objDataReader("ExampleValue2") & "") & "'></TD>")
                    Response.Write("</TR>")
                    intCount = intCount + 1
                End If
            Loop
            ' This is the highest suffix used, not the count. For example, three columns written
            ' give suffixes 0 to 2 and NumColumns 2, while no columns gives -1.
            intNumColumnRecords = intCount - 1
            objDataReader.Close()

            ' NumColumns tells the receiving page how far the numbered fields run.
            Response.Write("<TR><TD COLSPAN=10>&nbsp;<INPUT TYPE=HIDDEN NAME=DataSourceID VALUE='" & Server.HtmlEncode(strDataSourceID) & "'><INPUT TYPE=HIDDEN NAME=DataSourceName VALUE='" & Server.HtmlEncode(strDataSourceName) & "'><INPUT TYPE=HIDDEN NAME=SubmitType VALUE='Columns'><INPUT TYPE=HIDDEN NAME=NumColumns VALUE=" & intNumColumnRecords & "></TD></TR>")
            Response.Write("<TR><TD COLSPAN=10>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=10 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=SubmitButton VALUE='Submit Column Changes' OnClick='submitForm2();'> &nbsp;<INPUT TYPE=BUTTON CLASS=Button NAME=ResetButton VALUE='Reset Values' OnClick='document.frm2.reset()'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=10>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=10 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=RefreshColumnsButton VALUE='Refresh Columns' OnClick='refreshColumns();'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=10>&nbsp;</TD></TR>")
            Response.Write("</TABLE></FORM>")

' Both branches end here, as does an edit of a data source that no longer exists. The list
' branch jumps here after its own Close, so Close may run twice on the same connection.
CleanUp:
            objConnection.Close()
            ' Every path that reaches here has already closed its reader, so the reader is only
            ' dropped while the connection and command are disposed.
            objConnection.Dispose()
            objCommand.Dispose()
            objDataReader = Nothing


        Catch
            ' The error details are saved in session keys before DisplayError.aspx is executed.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            ' objConnection is Nothing if the failure came before it was set. Closing a connection
            ' already closed by the list branch's own Catch raises no error.
            If Not objConnection Is Nothing Then objConnection.Close()
            ' Discards the partial page so that only the error page is sent.
            Response.Clear()
            Server.Execute("DisplayError.aspx")
        End Try

    End Sub

End Class
