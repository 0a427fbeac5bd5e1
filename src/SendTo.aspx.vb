Imports System
Imports System.Data

Public Class SendTo
  Inherits System.Web.UI.Page

  ''' <summary>
  ''' Builds the form that sends a report or filter to another user: the posted details are carried
  ''' forward in hidden fields, the other eligible users are listed, and the form posts to
  ''' SendToResults.aspx.
  ''' </summary>
  Sub Main()
    Dim strDataSourceID As String
    Dim cmdReports As IDbCommand
    Dim conReports As IDbConnection

    Try
      ' Without a logged-on user the logon page is rendered instead and nothing else runs.
      If Session("User.UserID") = "" Then
        Response.Clear()
        Server.Execute("Logon.aspx")
        Exit Sub
      End If

      ' A SendToType of "R" means a report; any other value, including none, is treated as a
      ' filter in the headings and messages.
      Dim strSendToType As String = Request.Form("SendToType")
      Dim strSendToID As String
      Dim strOriginalName As String

      strDataSourceID = Request.Form("DataSourceID")
      strSendToID = Request.Form("SendToID")
      strOriginalName = Request.Form("Name")

      'Generate Menu Bar
      WriteMainMenu(Request, Response, Session)

      Response.Write("<TABLE WIDTH='100%' BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbNewLine)
      Response.Write("<TR><TD STYLE='width:10'>&nbsp;</TD></TR>" & vbNewLine)
      Response.Write("<TR>" & vbNewLine)

      If strSendToType = "R" Then
        Response.Write("<TD CLASS=PageHeader>SEND REPORT TO</TD>" & vbNewLine)
      Else
        Response.Write("<TD CLASS=PageHeader>SEND FILTER TO</TD>" & vbNewLine)
      End If

      Response.Write("</TR>" & vbNewLine)
      Response.Write("</TABLE>" & vbNewLine)
      Response.Write("<BR>" & vbNewLine)

      'Create objects
      GetDataObjects(ApplicationDataProviderName, conReports, cmdReports, "?")

      'Open Connection
      conReports.ConnectionString = ApplicationConnectionString
      conReports.Open()

      'Set Command Objects Connection To Opened Connection
      cmdReports.Connection = conReports

      'Get All Users except current
      cmdReports.CommandText = "SELECT UserID,Name FROM Users WHERE UserID <> '" & Replace(CStr(Session("User.UserID")), "'", "''") & "' AND Active = 'Y' AND SecurityLevel = 'U' ORDER BY Name"

      ' Only active users with SecurityLevel 'U' other than the current user are returned, ordered
      ' by name; single quotes in the current user ID are doubled in the SQL literal.
      Dim rdrReports As IDataReader = cmdReports.ExecuteReader

      'Write Report Results
      If rdrReports.Read Then

        Response.Write("<FORM NAME=frm METHOD=POST ACTION='SendToResults.aspx'>")
        ' The posted values go into single-quoted attributes, so after HTML encoding any single
        ' quote is written as &#39;.
        Response.Write("<INPUT TYPE=HIDDEN NAME=SendToType VALUE='" & Replace(Server.HtmlEncode(strSendToType), "'", "&#39;") & "'>" & vbNewLine)
        Response.Write("<INPUT TYPE=HIDDEN NAME=DataSourceID VALUE='" & Replace(Server.HtmlEncode(strDataSourceID), "'", "&#39;") & "'>" & vbNewLine)
        Response.Write("<INPUT TYPE=HIDDEN NAME=SendToID VALUE='" & Replace(Server.HtmlEncode(strSendToID), "'", "&#39;") & "'>" & vbNewLine)
        ' OriginalName keeps the posted name while the editable Name box below starts with the
        ' same value, so the target page receives both the original and the chosen name.
        Response.Write("<INPUT TYPE=HIDDEN NAME=OriginalName VALUE='" & Replace(Server.HtmlEncode(strOriginalName), "'", "&#39;") & "'>" & vbNewLine)
        Response.Write("<TABLE BORDER='0' CELLPADDING='0' CELLSPACING='0'>" & vbNewLine)

        If strSendToType = "R" Then
          Response.Write("<TR><TD STYLE='width:175'>&nbsp;<B>Report Being Sent:</B></TD><TD STYLE='width:300px'>" & Server.HtmlEncode(strOriginalName) & "</TD><TD WIDTH=175>&nbsp;</TD></TR>")
        Else
          Response.Write("<TR><TD STYLE='width:175'>&nbsp;<B>Filter Being Sent:</B></TD><TD STYLE='width:300px'>" & Server.HtmlEncode(strOriginalName) & "</TD><TD WIDTH=175>&nbsp;</TD></TR>")
        End If

        Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
        Response.Write("<TR><TD>&nbsp;<B>Send As Name:</B></TD><TD><INPUT NAME=Name MAXLENGTH=100 STYLE='width:300px' VALUE='" & Replace(Server.HtmlEncode(strOriginalName), "'", "&#39;") & "'></TD><TD>&nbsp;</TD></TR>")
        Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
        Response.Write("<TR><TD COLSPAN=3>&nbsp;<B>Select a User to Send To:</B></TD></TR>")
        Response.Write("<TR><TD COLSPAN=3><SELECT NAME=SendToUserID SIZE=10 STYLE='width:500px'>")

        ' i only marks the first user as SELECTED.
        Dim i As Integer = 1

        ' The If above already consumed the first row, so this bottom-tested loop writes it before
        ' reading the next; a top-tested Read loop would skip that first user.
        Do
          Response.Write("<OPTION VALUE='" & Replace(Server.HtmlEncode(rdrReports.Item("UserID")), "'", "&#39;") & "'")
          If (i = 1) Then Response.Write(" SELECTED")
          Response.Write(">" & Server.HtmlEncode(rdrReports.Item("Name")) & " (" & Server.HtmlEncode(rdrReports.Item("UserID")) & ")")
          Response.Write("</OPTION>")
          i += 1
        Loop While rdrReports.Read()

        Response.Write("</SELECT></TD></TR>")

        Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
        Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
        Response.Write("<TR><TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=BUTTON CLASS=Button NAME=SubmitButton VALUE='Send To User' OnClick='document.frm.submit();'> &nbsp;<INPUT TYPE=BUTTON CLASS=Button NAME=ResetButton VALUE='Reset Values' OnClick='document.frm.reset()'></TD><TD>&nbsp;</TD></TR>")
        Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
        Response.Write("<TR><TD COLSPAN=3>&nbsp;</TD></TR>")
        Response.Write("</TABLE></FORM>")

      Else
        ' With no other eligible user, no form is written, only this message.
        If strSendToType = "R" Then
          Response.Write("<BR><B>There are no Users other than yours at this time to send the Report to.</B>")
        Else
          Response.Write("<BR><B>There are no Users other than yours at this time to send the Filter to.</B>")
        End If
      End If

      ' On the success path the reader and connection are closed here; the Catch closes only the
      ' connection.
      rdrReports.Close()
      conReports.Close()

      'Cleanup
      conReports = Nothing
      cmdReports = Nothing
      rdrReports = Nothing

    Catch ex As Exception
      ' Error details go to the session, partial output is cleared, and DisplayError.aspx renders
      ' in its place.
      Session("Err.Number") = Err.Number
      Session("Err.Erl") = Err.Erl
      Session("Err.Description") = Err.Description
      If Not conReports Is Nothing Then conReports.Close()
      Response.Clear()
      Server.Execute("DisplayError.aspx")
    End Try
  End Sub

End Class
