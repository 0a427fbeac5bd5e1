Imports ezWebReports.GlobalModule

Public Class AddNewUser
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders the form for creating a user. As on the other admin pages, a visitor who is not
    ''' logged on is sent to the logon page, and any security level other than "A" gets a refusal
    ''' message.
    ''' </summary>
    Public Sub Main()
        Try
            'Check the session variable to confirm user is logged in
            If Session("User.UserID") = "" Then
                ' A missing user ID replaces this page's output with Logon.aspx and stops before
                ' the menu is written.
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            If Session("User.SecurityLevel") <> "A" Then
                Response.Write("<BR><BR><B>You do not have permissions to access this page.</B>")
                Exit Sub
            End If

            WriteMainMenu(Request, Response, Session)

            Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD CLASS=Header>ADD NEW USER</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)

            Response.Write("<BR>" & vbCrLf)

            ' The form posts UserID, Name and SecurityLevel to AddNewUserResults.aspx, which reads
            ' them by these names.
            Response.Write("<FORM NAME=frm METHOD=POST ACTION='AddNewUserResults.aspx'>")
            Response.Write("<TABLE BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbCrLf)
            Response.Write("<TR><TD CLASS=WhiteFontNavyBG COLSPAN=2 ALIGN=LEFT>&nbsp;<B>New User Details</B></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD STYLE='width:110'>&nbsp;<B>User ID:</B></TD><TD STYLE='width:300'><INPUT NAME=UserID MAXLENGTH=50 STYLE='width:250px'></TD><TD WIDTH=175>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD>&nbsp;<B>Name:</B></TD><TD><INPUT NAME=Name MAXLENGTH=50 STYLE='width:250px'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            ' The level defaults to "U"; "A" is the value these pages check for administrator
            ' access.
            Response.Write("<TR><TD>&nbsp;<B>Security Level:</B></TD><TD><SELECT NAME=SecurityLevel STYLE='width:120px'><OPTION VALUE='U' SELECTED>User</OPTION>U<OPTION VALUE='A'>Administrator</OPTION></SELECT></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            ' Session("ActionButtonStatus") is written inside the submit button's tag, so any
            ' attribute text it holds applies to that button, and an empty value adds nothing;
            ' both buttons act only through the frm script calls.
            Response.Write("<TR><TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=SubmitButton VALUE='Add New User' OnClick='frm.submit();'" & Session("ActionButtonStatus") & "> &nbsp;<INPUT TYPE=BUTTON CLASS=Button NAME=ResetButton VALUE='Reset Values' OnClick='frm.reset()'></TD><TD>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
            Response.Write("</TABLE></FORM>")

        Catch
            ' The error details go into the session for DisplayError.aspx, and the partial form is
            ' cleared first.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            Response.Clear()
            Server.Execute("DisplayError.aspx")
        End Try
    End Sub
End Class
