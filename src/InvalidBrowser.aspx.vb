Option Explicit On 

Imports System.Data.SqlClient

Public Class InvalidBrowser
    Inherits System.Web.UI.Page

    Sub Main()

        WriteMainMenu(Request, Response, Session)

        ' Reached from Logon through Server.Execute after Response.Clear when the user-agent check
        ' fails, so only the menu and this message are sent.
        Response.Write("<BR><BR><BR><BR><BR><BR><CENTER><FONT SIZE=+1><B>" & _
            "This application requires<BR><BR>" & _
            "Internet Explorer version 5.5 and higher<BR><BR> or" & _
            "<BR><BR>Netscape Navigator <BR><BR>version 6.1 and higher." & _
            "</B><BR><BR></FONT>")

    End Sub

End Class
