Option Explicit On 

Imports System.Data
Imports System.Data.SqlClient

Public Class Logon
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Three paths run in order: the user-agent gate, the Windows-integrated logon when
    ''' ApplicationUsesWindowsSecurity is "Y", and then the form logon, which either draws the form
    ''' or checks posted credentials. Each path ends by writing output, or by clearing the response
    ''' and handing over to another page with Server.Execute before exiting.
    ''' </summary>
    Sub Main()

        Dim ParameterString As String
        Dim Cmd As IDbCommand
        Dim Conn As IDbConnection
        Dim Rdr As IDataReader
        Dim Password As String
        Dim ExpDate As DateTime

        ' Reset first so that a failed or abandoned attempt never leaves an earlier True in place.
        Session("User.LoggedIn") = False

        ' A remembered UserID cookie means the ID field will be prefilled, so focus goes straight
        ' to the password box.
        If Not Request.Cookies("ezWebReports.UserID") Is Nothing Then
            Response.Write("<BODY ONLOAD='document.frm.Password.focus();'>")
        Else
            Response.Write("<BODY ONLOAD='document.frm.UserID.focus();'>")
        End If


        ' Check For The Correct Browser
        ' *****************************
        Dim BrowserString As String

        BrowserString = Request.ServerVariables("HTTP_USER_AGENT")
        Dim BrowserOK As Boolean = False
        ' Matching is by substring only, so any user agent containing one of the four accepted
        ' markers passes. A header containing none of them, including an empty one, fails.
        If InStr(BrowserString, "MSIE 5.5") > 0 Then
            BrowserOK = True
        End If

        If InStr(BrowserString, "MSIE 6") > 0 Then
            BrowserOK = True
        End If

        If InStr(BrowserString, "Netscape6") > 0 Then
            BrowserOK = True
        End If

        If InStr(BrowserString, "Netscape/7") > 0 Then
            BrowserOK = True
        End If

        If BrowserOK = False Then
            ' Clear discards the BODY tag already written, so only the executed page's output
            ' reaches the browser.
            Response.Clear()
            Server.Execute("InvalidBrowser.aspx")
            Exit Sub
        End If


        ' Check For Windows Integrated Security (No Logon Form)
        ' *****************************************************
        If ApplicationUsesWindowsSecurity = "Y" Then

            Dim UserName As String


            Try

                ' LOGON_USER is lowercased and its backslash turned into a slash, so a value like
                ' domain\name only matches a UserID stored as domain/name; only a row with
                ' Active='Y' counts.
                UserName = LCase(Request.ServerVariables("LOGON_USER"))
                ' Change Backslash To A Forward Slash
                UserName = Replace(UserName, "\", "/")

                GetDataObjects(ApplicationDataProviderName, Conn, Cmd, ParameterString)
                Conn.ConnectionString = ApplicationConnectionString
                Conn.Open()
                Cmd.Connection = Conn
                ' Apostrophes in the name are doubled so that one inside a name stays within the
                ' quoted SQL literal.
                Cmd.CommandText = "SELECT UserID,Name,LastLogonDate,Active,AccessAllDataSources,SecurityLevel FROM Users WHERE UserID = '" & Replace(UserName, "'", "''") & "' AND Active='Y'"
                Rdr = Cmd.ExecuteReader()

                If Rdr.Read() Then
                    Session("User.SecurityLevel") = Trim(Rdr("SecurityLevel"))
                    ' A null LastLogonDate becomes the 1900 value that Main compares against to
                    ' hide the last-logon line.
                    If IsDBNull(Rdr("LastLogonDate")) Then
                        Session("User.LastLogonDate") = CDate("01/01/1900 00:00")
                    Else
                        Session("User.LastLogonDate") = Rdr("LastLogonDate")
                    End If
                    Session("User.AccessAllDataSources") = Rdr("AccessAllDataSources")
                    Session("User.UserID") = Rdr("UserID")
                    Session("User.Name") = Rdr("Name")
                    Session("User.Browser") = Request.ServerVariables("HTTP_USER_AGENT")

                    ' The reader must be closed before UpdateDateTimeField reuses Cmd on the same
                    ' connection. The session keeps the date read before the update, so Main shows
                    ' the previous logon rather than this one.
                    Rdr.Close()
                    UpdateDateTimeField(Cmd, ParameterString, "Users", "LastLogonDate", "UserID=", Now(), Session("User.UserID"))

                    Conn.Close()
                    Rdr = Nothing
                    Cmd.Dispose()
                    Conn.Dispose()

                    ' LoggedIn turns True only after the update and cleanup succeed; an exception
                    ' before this leaves it False.
                    Session("User.LoggedIn") = True

                    Response.Clear()
                    Server.Execute("Main.aspx")
                    Exit Sub
                Else
                    ' No active matching row means the user gets the not-authorized message, with
                    ' no fallback to the logon form.
                    Rdr.Close()
                    Conn.Close()
                    Rdr = Nothing
                    Cmd.Dispose()
                    Conn.Dispose()

                    WriteMainMenu(Request, Response, Session)

                    Response.Write("<CENTER><FONT SIZE=3>" & _
                        "<BR><BR><BR><BR><BR><BR>" & _
                        "<B>" & _
                        "You Are Not Authorized To Use This Application" & _
                        "</B>" & _
                        "</FONT></CENTER>")
                End If

            Catch

                ' The error details are stored in the session so that DisplayError.aspx, run
                ' below, can show them.
                Session("Err.Number") = Err.Number
                Session("Err.Erl") = Err.Erl
                Session("Err.Description") = Err.Description
                ' Conn is still Nothing if GetDataObjects failed before creating it, hence the
                ' guard.
                If Not Conn Is Nothing Then Conn.Close()
                Response.Clear()
                Server.Execute("DisplayError.aspx")
            End Try

            ' Leaving here means an application using Windows security never reaches the form
            ' logon, whatever the outcome above.
            Exit Sub
        End If


        ' Cookies Must Be Enabled Since We're Using The UserLoginID Cookie
        ' ****************************************************************
        Dim UserLoginID As String

        If Not Request.Cookies("ezWebReports.UserID") Is Nothing Then
            ' The cookie value is HTML-encoded because it is written into the UserID box's VALUE
            ' attribute.
            UserLoginID = Server.HtmlEncode(Request.Cookies("ezWebReports.UserID").Value)
        Else
            UserLoginID = ""
        End If


        ' And binds tighter than Or, so the form is drawn when both posted fields are empty, or
        ' whenever LoginForm=True. The second case is how a failed attempt, re-executed with its
        ' fields still posted, gets the form back.
        If Request.Form("UserID") = "" And Request.Form("Password") = "" Or Request.QueryString("LoginForm") = "True" Then

            WriteMainMenu(Request, Response, Session)

            ' Draw The Logon Form
            ' *******************
            Response.Write("<FORM NAME=frm METHOD=POST ACTION='Logon.aspx'>" & vbCrLf)

            Response.Write("<TABLE WIDTH='100%'>" & vbCrLf)
            Response.Write("<TR HEIGHT=600 VALIGN=TOP>" & vbCrLf)
            Response.Write("<TD WIDTH=100% ALIGN=CENTER VALIGN=TOP>" & vbCrLf)

            Response.Write("<FONT SIZE=+1>" & vbCrLf)
            Response.Write("<BR><BR>" & vbCrLf)
            Response.Write("<IMG SRC='ezWebReports Logo.gif' BORDER=0>")
            Response.Write("<BR><BR>" & vbCrLf)
            ' Invalid=True is only supplied by the re-execution after a failed attempt below.
            If Request.QueryString("Invalid") = "True" Then
                Response.Write("*** Invalid Logon ***<BR><BR>")
            End If
            Response.Write("<B>Please Log On</B></FONT><BR><BR><BR>" & vbCrLf)

            Response.Write("<TABLE>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD WIDTH=75><B>User ID:</B></TD>" & vbCrLf)
            Response.Write("<TD WIDTH=150><INPUT NAME=UserID VALUE='" & UserLoginID & "' STYLE='width:150px'></TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD COLSPAN=2>&nbsp;</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD WIDTH=75><B>Password:</B></TD>" & vbCrLf)
            Response.Write("<TD WIDTH=150><INPUT TYPE=PASSWORD NAME=Password STYLE='width:150px'></TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD COLSPAN=2>&nbsp;</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            ' An unchecked box posts nothing, which later routes a successful logon to Main; a
            ' checked one routes it to ChangePassword.aspx.
            Response.Write("<TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=CHECKBOX NAME=ChangePassword> Change Password After Logon</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD COLSPAN=2>&nbsp;</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD COLSPAN=2 ALIGN=CENTER><INPUT TYPE=SUBMIT CLASS=Button VALUE='   Log On   ' ID='Submit1' NAME='Submit1'></TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("<TR>" & vbCrLf)
            Response.Write("<TD COLSPAN=2 ALIGN=CENTER><BR><A HREF=javascript:displayHelp('HelpLogon.htm')><B>[Help]</B></A></TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)

            Response.Write("</FONT>" & vbCrLf)

            Response.Write("</TD>" & vbCrLf)
            Response.Write("</TR>" & vbCrLf)
            Response.Write("</TABLE>" & vbCrLf)

            Response.Write("</FORM>" & vbCrLf)

            Exit Sub
        End If


        Try

            ' Process The Logon
            ' *****************
            GetDataObjects(ApplicationDataProviderName, Conn, Cmd, ParameterString)
            Conn.ConnectionString = ApplicationConnectionString
            Conn.Open()
            Cmd.Connection = Conn
            ' The posted ID is lowercased, as in the Windows path, and its apostrophes are
            ' doubled; the stored Password and PasswordChangeDate are also fetched for the checks
            ' below.
            Cmd.CommandText = "SELECT UserID,Name,LastLogonDate,Active,AccessAllDataSources,SecurityLevel,PasswordChangeDate,Password FROM Users WHERE UserID = '" & Replace(LCase(Request.Form("UserID")), "'", "''") & "' AND Active='Y'"
            Rdr = Cmd.ExecuteReader()

            If Rdr.Read() Then
                ' A null stored password is passed to DecryptData as an empty string rather than
                ' failing the read.
                If IsDBNull(Rdr("Password")) Then
                    Password = ""
                Else
                    Password = Rdr("Password")
                End If

                ' Success means DecryptData, given the stored value and the trimmed typed
                ' password, returns anything other than the sentinel text "Invalid Key!"; the
                ' decrypted result itself is not compared with anything.
                If DecryptData(Password, Trim(Request.Form("Password"))) <> "Invalid Key!" Then

                    Session("User.SecurityLevel") = Rdr("SecurityLevel")
                    If IsDBNull(Rdr("LastLogonDate")) Then
                        Session("User.LastLogonDate") = CDate("01/01/1900 00:00")
                    Else
                        Session("User.LastLogonDate") = CDate(Rdr("LastLogonDate"))
                    End If
                    If IsDBNull(Rdr("PasswordChangeDate")) Then
                        Session("User.PasswordChangeDate") = CDate("01/01/1900 00:00")
                    Else
                        Session("User.PasswordChangeDate") = CDate(Rdr("PasswordChangeDate"))
                    End If
                    Session("User.AccessAllDataSources") = Rdr("AccessAllDataSources")
                    ' A null or 1900 change date gives the 1900 ExpDate, which is always in the
                    ' past, so the password counts as expired. Otherwise, with
                    ' ApplicationPasswordExpireDays at 90 and a change 100 days ago, ExpDate falls
                    ' 10 days ago and is also expired.
                    If IsDBNull(Rdr("PasswordChangeDate")) Then
                        ExpDate = CDate("01/01/1900 00:00")
                    Else
                        If Format(Rdr("PasswordChangeDate"), "yyyy-MM-dd") = "1900-01-01" Then
                            ExpDate = CDate("01/01/1900 00:00")
                        Else
                            If ApplicationPasswordExpireDays > 0 Then
                                ExpDate = DateAdd("d", ApplicationPasswordExpireDays, CDate(Session("User.PasswordChangeDate")))
                            Else
                                ' Zero or negative expiry days give the far-future 2099 value, so
                                ' the password does not expire.
                                ExpDate = CDate("01/01/2099 00:00")
                            End If
                        End If
                    End If
                    Session("User.UserID") = Rdr("UserID")
                    Session("User.Name") = Rdr("Name")
                    Session("User.Browser") = Request.ServerVariables("HTTP_USER_AGENT")

                    Rdr.Close()
                    ' This is the same close-then-update order as the Windows path; Cmd and the
                    ' open connection are reused for the LastLogonDate write.
                    UpdateDateTimeField(Cmd, ParameterString, "Users", "LastLogonDate", "UserID=", Now(), Session("User.UserID"))

                    Conn.Close()
                    Rdr = Nothing
                    Cmd.Dispose()
                    Conn.Dispose()

                    ' Check For Password Expiration
                    If DateDiff(DateInterval.Minute, ExpDate, Now()) > 0 Then
                        ' DateDiff counts minutes from ExpDate to now, so any positive count means
                        ' ExpDate has passed. The user is then sent to ChangePassword.aspx with
                        ' LoggedIn still False.
                        Session("User.PasswordExpired") = True

                        Response.ClearHeaders()
                        Response.ClearContent()
                        Server.Execute("ChangePassword.aspx")
                        Exit Sub
                    End If

                    ' Explicitly False so that a value left from an earlier expired attempt does
                    ' not carry over.
                    Session("User.PasswordExpired") = False


                    If Request.Form("ChangePassword") = "" Then
                        Session("User.LoggedIn") = True

                        Response.Clear()
                        ' The cookie remembers the ID for 30 days; on the next visit it prefills
                        ' the field and moves focus to the password.
                        Response.Cookies("ezWebReports.UserID").Value = Session("User.UserID")
                        Response.Cookies("ezWebReports.UserID").Expires = Now.AddDays(30)
                        Response.Clear()
                        Server.Execute("Main.aspx")
                    Else
                        ' With the checkbox ticked, LoggedIn stays False and the user is taken to
                        ' change the password instead of to Main.
                        Session("User.LoggedIn") = False

                        Response.Clear()
                        Server.Execute("ChangePassword.aspx")
                    End If
                    Exit Sub
                End If

                ' Reached when the user exists but the password check failed.
                Rdr.Close()
                Conn.Close()
                Rdr = Nothing
                Cmd.Dispose()
                Conn.Dispose()

                Response.Clear()
                ' Re-executing this page with LoginForm=True forces the form branch even though
                ' UserID and Password are still posted, and Invalid=True adds the error line.
                Server.Execute("Logon.aspx?LoginForm=True&Invalid=True")
                Exit Sub
            End If

            ' An unknown or inactive user gets exactly the same response as a wrong password.
            Rdr.Close()
            Conn.Close()
            Rdr = Nothing
            Cmd.Dispose()
            Conn.Dispose()

            Response.Clear()
            Server.Execute("Logon.aspx?LoginForm=True&Invalid=True")

        Catch

            ' As in the Windows path, the error details go to the session for DisplayError.aspx,
            ' and the connection is closed if one was created.
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            If Not Conn Is Nothing Then Conn.Close()
            Response.Clear()
            Server.Execute("DisplayError.aspx")

        End Try


    End Sub

End Class
