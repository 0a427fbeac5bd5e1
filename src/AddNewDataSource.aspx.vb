Imports System.Data
Imports ezWebReports.GlobalModule

Public Class AddNewDataSource
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders the form for adding a data source. Only a logged-on user whose session security
    ''' level is "A" gets the form. Anyone not logged on gets the logon page instead, and other
    ''' users get a short refusal message.
    ''' </summary>
    Public Sub Main()
        Dim cmd As IDbCommand
        Dim conn As IDbConnection

        Try
            'Check the session variable to confirm user is logged in
            If Session("User.UserID") = "" Then
                ' With no user ID in the session, anything already buffered is discarded and
                ' Logon.aspx is rendered in place of this page; Exit Sub then stops any menu or
                ' form output.
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            ' Any level other than "A" gets only the refusal text, with no menu, so the check must
            ' stay ahead of WriteMainMenu.
            If Session("User.SecurityLevel") <> "A" Then
                Response.Write("<BR><BR><B>You do not have permissions to access this page.</B>")
                Exit Sub
            End If

            WriteMainMenu(Request, Response, Session)


            ' GetDataObjects supplies conn and cmd for the application's own database; the
            ' connection string must be set and the connection opened before the command is bound
            ' to it and run.
            GetDataObjects(ApplicationDataProviderName, conn, cmd, "?")
            conn.ConnectionString = ApplicationConnectionString
            conn.Open()
            cmd.Connection = conn

            Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD CLASS=Header>ADD NEW DATA SOURCE</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)

            Response.Write("<BR>" & vbCrLf)

            ' The input names DataSourceName, DataProviderID, TableViewName and ConnectionString
            ' are the keys AddNewDataSourceResults.aspx reads from Request.Form, so renaming one
            ' here means renaming it there too.
            Response.Write("<FORM NAME=frm METHOD=POST ACTION='AddNewDataSourceResults.aspx'>")
            Response.Write("<TABLE BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD CLASS=WhiteFontNavyBG COLSPAN=2 ALIGN=LEFT>&nbsp;<B>New Data Source Details</B></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD STYLE='width:120'>&nbsp;<B>Data Source Name:</B></TD><TD STYLE='width:500'><INPUT NAME=DataSourceName MAXLENGTH=100 STYLE='width:350px'></TD><TD WIDTH=10>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD>&nbsp;<B>Data Provider:</B></TD><TD><SELECT NAME=DataProviderID STYLE='width:350px'>")
            'Get a list of Data Providers
            Dim rdr As IDataReader
            ' Each DataProvider row becomes one option whose value is DataProviderID, listed in
            ' order of description.
            cmd.CommandText = "SELECT DataProviderID,DataProviderName,DataProviderDescription FROM DataProvider ORDER BY DataProviderDescription"
            rdr = cmd.ExecuteReader()
            ' i counts rows only so that the first option, the lowest description, is marked
            ' SELECTED; with no provider rows the list is empty and nothing is selected.
            Dim i As Integer = 1
            While rdr.Read()
                Response.Write("<OPTION VALUE='" & rdr("DataProviderID") & "'")
                If i = 1 Then
                    Response.Write(" SELECTED")
                End If
                ' The option text shows the description followed by the provider name in
                ' parentheses, so a row with description "D" and name "N" reads "D (N)".
                Response.Write(">" & rdr("DataProviderDescription") & " (" & rdr("DataProviderName") & ")</OPTION>")
                i = i + 1
            End While
            rdr.Close()
            Response.Write("</SELECT></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD>&nbsp;<B>Table/View Name:</B></TD><TD><INPUT NAME=TableViewName MAXLENGTH=255 STYLE='width:350px'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD>&nbsp;<B>Connection String:</B></TD><TD><INPUT NAME=ConnectionString MAXLENGTH=255 STYLE='width:500px'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            ' Both buttons are plain buttons, so the form is sent only through the
            ' document.frm.submit() script call; Reset returns every field to its initial value,
            ' including the first provider.
            Response.Write("<TR><TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=SubmitButton VALUE='Add New Data Source' OnClick='document.frm.submit();'> &nbsp;<INPUT TYPE=BUTTON CLASS=Button NAME=ResetButton VALUE='Reset Values' OnClick='document.frm.reset()'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("</TABLE></FORM>")

            ' The reader is already closed here; if an exception is raised earlier, these closing
            ' calls are skipped.
            conn.Close()
            conn.Dispose()
            cmd.Dispose()

        Catch
            ' The error details are kept in the session for DisplayError.aspx, and the partial
            ' page is cleared so that only the error page is sent.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            Response.Clear()
            Server.Execute("DisplayError.aspx")
        End Try
    End Sub
End Class
