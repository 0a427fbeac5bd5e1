Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail

Imports Excel = Aspose.Excel

Public Class DisplayError
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Writes the shared main menu, then a banner and a message block that shows the error
    ''' description stored in session state, then clears the stored error values.
    ''' </summary>
    Sub Main()
        WriteMainMenu(Request, Response, Session)

        Response.Write("<BR>")
        Response.Write("<TABLE WIDTH=100% BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbCrLf)
        Response.Write("<TR>" & vbCrLf)
        Response.Write("<TD STYLE='font-family:Arial,Sans-Serif;font-size:10pt;font-weight:bold;color:White;background-color:#000060;border-top:none;border-bottom:none'>ERROR</TD>" & vbCrLf)
        Response.Write("</TR>" & vbCrLf)
        Response.Write("</TABLE>" & vbCrLf)

        Response.Write("<BR>")
        Response.Write("<TABLE WIDTH=100% BORDER=0 CELLPADDING=0 CELLSPACING=0>" & vbCrLf)
        Response.Write("<TR>" & vbCrLf)
        Response.Write("<TD STYLE='font-family:Arial,Sans-Serif;font-size:9pt;color:#000060;;border-top:none;border-bottom:none'><B>An error has occurred while processing your request:</B>" & vbCrLf)
				Response.Write("<BR><BR><BR>")
        ' The text comes from Session("Err.Description") as set by whatever code handled the
        ' error; when it is empty, the block shows only the two bold sentences.
        Response.Write(Session("Err.Description") & vbCrLf)
				Response.Write("<BR><BR><BR>")
        Response.Write("<B>Please re-try your action, and if you receive this error message again, contact your Help Desk.</B>" & vbCrLf)
        Response.Write("</FONT></TD></TR></TABLE>" & vbCrLf)

        ' Resetting the error number, line and description means a later visit to this page does
        ' not show the same error again.
        Session("Err.Number") = 0
        Session("Err.Erl") = 0
        Session("Err.Description") = ""
    End Sub

End Class
