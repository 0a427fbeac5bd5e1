Option Explicit On 

Imports System.Data.SqlClient

Public Class Logoff
    Inherits System.Web.UI.Page


    Sub Main()

        ' The identity values are blanked before the menu is written, so anything reading them
        ' during this response sees a logged-off user; Main sends any later request with an empty
        ' UserID back to Logon.
        Session("User.UserID") = ""
        Session("User.SecurityLevel") = ""
        Session("User.LoggedIn") = False

        WriteMainMenu(Request, Response, Session)

        Response.Write("<CENTER><FONT SIZE=+1>")

        Response.Write("<B>")
        Response.Write("<BR><BR><BR>")
        Response.Write("<IMG SRC='ezWebReports Logo.gif' BORDER=0>")
        Response.Write("<BR><BR><BR>")
        Response.Write("You Are Now Logged Off")
        Response.Write("<BR>")
        Response.Write("<BR>")
        Response.Write("</B>")

        Response.Write("</FONT>")

        Response.Write("<BR>")
        Response.Write("<BR>")
        Response.Write("<BR>")
        Response.Write("<BR>")

        Response.Write("<A HREF='Main.aspx'>Click Here To Log Back On</A>")

        Response.Write("</CENTER>")

        ' Abandon comes last because the session is only discarded once the request ends, so the
        ' values set above still govern this response.
        Session.Abandon()

    End Sub

End Class
