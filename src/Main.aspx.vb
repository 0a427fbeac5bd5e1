Option Explicit On 

Imports System.Data.SqlClient

Public Class Main
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every request without a UserID in the session is handed to Logon before any output, so this
    ''' page is only drawn after a successful logon.
    ''' </summary>
    Sub Main()

        Try

            ' In VB a Nothing session value compares equal to "", so a fresh session and one
            ' blanked by Logoff both take this branch.
            If Session("User.UserID") = "" Then
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            WriteMainMenu(Request, Response, Session)

            ' PasswordChanged=True in the query adds a red confirmation line; otherwise the same
            ' vertical space is filled with breaks.
            If Request.QueryString("PasswordChanged") = "True" Then
                Response.Write("<BR><BR><BR>" & _
                    "<CENTER>" & _
                    "<FONT COLOR=Red><B>" & _
                    "Your password has been changed." & _
                    "</B></FONT>" & _
                    "</CENTER>" & _
                    "<BR><BR>")
            Else
                Response.Write("<BR><BR><BR><BR>" & vbCrLf)
            End If

            Response.Write("<CENTER>" & vbCrLf)
            Response.Write("<FONT SIZE=+1><B>" & vbCrLf)
            Response.Write("Welcome To<BR><BR>" & _
                "<IMG SRC='ezWebReports Logo.gif' BORDER=0>")
            Response.Write("<BR><BR>" & vbCrLf)

            ' The three buttons call the client-side selectMenu with 1, 2 or 3; that function is
            ' not defined in this page's output.
            Response.Write("<INPUT TYPE=Button CLASS=Button STYLE='width:130' VALUE='Generate Reports' onClick=selectMenu(1)><BR><BR>" & vbCrLf)
            Response.Write("<INPUT TYPE=Button CLASS=Button STYLE='width:130' VALUE='Design Reports' onClick=selectMenu(2)><BR><BR>" & vbCrLf)
            Response.Write("<INPUT TYPE=Button CLASS=Button STYLE='width:130' VALUE='Edit Filters' onClick=selectMenu(3)><BR><BR>" & vbCrLf)
            Response.Write("<A HREF=javascript:displayHelp('HelpOverview.htm')><B>[Help]</B></A>" & vbCrLf)

            Response.Write("</B></FONT>" & vbCrLf)

            Response.Write("<BR><BR><BR><BR>" & vbCrLf)
            ' The 1900 value is the one Logon stores when LastLogonDate was null, so first-time
            ' users see no last-logon line.
            If CDate(Session("User.LastLogonDate")) <> #1/1/1900# Then
                ' The date part uses the configured FormattingDateFormat, and the time is always
                ' shown in 12-hour form with AM/PM.
                Response.Write("<B>Your last logon was at: &nbsp;" & Format(Session("User.LastLogonDate"), FormattingDateFormat) & " " & Format(Session("User.LastLogonDate"), "hh:mm tt") & "</B>" & vbCrLf)
            End If

            Response.Write("<BR><BR><BR><BR><BR>" & vbCrLf)
            Response.Write(Session("CopyrightMessage") & vbCrLf)
            Response.Write("</CENTER>" & vbCrLf)

        Catch

            ' Any failure while drawing the page is recorded in the session, and the partial
            ' output is replaced by DisplayError.aspx.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            Response.Clear()
            Server.Execute("DisplayError.aspx")

        End Try

    End Sub

End Class
