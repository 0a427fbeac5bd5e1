Imports System.Data
Imports ezWebReports.GlobalModule

Public Class AddNewUserResults
    Inherits System.Web.UI.Page

    Public Sub Main()
        Dim strUserID, strPassword As String
        Dim cmd As IDbCommand
        Dim conn As IDbConnection
        Dim rdr As IDataReader
        Dim param As Object
        Dim strParameterString As String

        Try
            'Check the session variable to confirm user is logged in
            If Session("User.UserID") = "" Then
                Response.Clear()
                Server.Execute("Logon.aspx")
                Exit Sub
            End If

            If Session("User.SecurityLevel") <> "A" Then
                Response.Write("<BR><BR><B>You don't have permissions to access this page.</B>")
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

            'Get the user id in the request form
            'Display message if user already exists, otherwise add the new user
            GetDataObjects(ApplicationDataProviderName, conn, cmd, strParameterString)
            conn.ConnectionString = ApplicationConnectionString
            conn.Open()
            cmd.Connection = conn

            'Make sure that the requested User ID does not already exist
            'Do not make this case sensitive since if user is set up for windows security,
            'the variable (AUTH_USER) will not be the same case every time
            'For database security, change the USERID to lower case in the form validation
            strUserID = LCase(Request.Form("UserID"))
            strUserID = Replace(strUserID, "\", "/")
            cmd.CommandText = "SELECT UserID,Name FROM Users WHERE UserID = '" & Replace(strUserID, "'", "''") & "'"
            rdr = cmd.ExecuteReader()
            If rdr.Read Then
                'Requested User ID already exists
                Response.Write("<BR><BR><B>The User ID " & Server.HtmlEncode(Request.Form("UserID")) & " already exists. &nbsp;Please select a different User ID.</B>")
                rdr.Close()
                rdr = Nothing
                conn.Close()
                cmd.Dispose()
                conn.Dispose()
                Exit Sub
            End If
            rdr.Close()

            cmd.CommandText = "INSERT INTO Users (UserID,Name,Active,AccessAllDataSources,SecurityLevel) " & _
                     " VALUES('" & Replace(strUserID, "'", "''") & "','" & Replace(Request.Form("Name"), "'", "''") & "','Y','Y','" & Replace(Request.Form("SecurityLevel"), "'", "''") & "')"
            cmd.ExecuteNonQuery()

            'Create an initial password that will be used if the user
            'is using database security.
            '6 character password, letters & numbers only
            If ApplicationUsesWindowsSecurity = "N" Then
                strPassword = GenerateInitialPassword()
                cmd.CommandText = "UPDATE Users SET Password = " & strParameterString & " WHERE UserID = '" & Replace(strUserID, "'", "''") & "'"
                param = cmd.CreateParameter
                param.ParameterName = strParameterString
                Select Case LCase(ApplicationDataProviderName)
                    Case "system.data.oledb", "oracle.dataaccess", "microsoft.data.odbc"
                        param.DbType = DbType.AnsiString
                        param.Size = 255
                        'Encrypt a random string instead of "xyz".  This adds to database security.
                        Dim abRndChr() As Byte = EncryptData(GenerateRandomString, strPassword)
                        Dim strRndChr As String = ""
                        For i As Integer = 0 To abRndChr.Length - 1
                            strRndChr = strRndChr & Chr(abRndChr(i))
                        Next
                        param.Value = strRndChr
                    Case Else
                        param.DbType = DbType.Binary
                        param.Value = EncryptData(GenerateRandomString, strPassword)
                End Select
                param.Direction = ParameterDirection.Input
                cmd.Parameters.Clear()
                cmd.Parameters.Add(param)
                cmd.ExecuteNonQuery()
            End If

            conn.Close()
            conn.Dispose()
            cmd.Dispose()

            Response.Write("<BR><B>User '" & Server.HtmlEncode(Request.Form("Name")) & "' has been added with the User ID '" & Server.HtmlEncode(Request.Form("UserID")) & "'.</B>" & vbCrLf)
            If ApplicationUsesWindowsSecurity = "N" Then
                Response.Write("<BR><BR><B>The initial password for this new user is: &nbsp; <FONT COLOR=Red SIZE=+1>" & strPassword & "</FONT></B>" & vbCrLf)
            End If
            Response.Write("<BR><BR><BR><INPUT TYPE=BUTTON CLASS=BUTTON VALUE='Add Another New User' ONCLICK=JavaScript:document.location.href='AddNewUser.aspx';> &nbsp; <INPUT TYPE=BUTTON CLASS=BUTTON VALUE='View/Edit This User' ONCLICK=JavaScript:document.location.href='ViewEditUsers.aspx?UserID=" & Server.UrlEncode(Request.Form("UserID")) & "';>")

        Catch
            Session("Err.Number") = Err.Number
            Session("Err.Erl") = Err.Erl
            Session("Err.Description") = Err.Description
            Response.Clear()
            Server.Execute("DisplayError.aspx")
        End Try
    End Sub

    Private Function GenerateInitialPassword()
        'Get 6 random characters
        Dim intRndNo As Integer
        Dim intRndChr As Integer
        Dim acUsedNumbers() As Integer = {102, 105, 106, 108, 111, 116, 117, 118} 'f,i,j,l,o,t,u,v
        Dim strPassword As String = ""
        Dim intLoop As Integer
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
        For intLoop = 1 To 6
            intRndNo = Int(SecureRnd(rng) * 10)  'Range 0-9
            'Don't allow numbers used by the actual password string
            Do
                intRndChr = Int(SecureRnd(rng) * 26)
            Loop While Array.IndexOf(acUsedNumbers, intRndChr + 97) <> -1   '97="a"
            Select Case CInt(Int(SecureRnd(rng) * 2))
                Case 0
                    strPassword = strPassword & Chr(intRndNo + 48)  '48="0"
                Case 1
                    strPassword = strPassword & Chr(intRndChr + 97) '97="a"
            End Select
        Next intLoop
        GenerateInitialPassword = LCase(strPassword)
    End Function

    'Returns a random number in the range 0 to less than 1
    Private Function SecureRnd(ByVal rng As System.Security.Cryptography.RandomNumberGenerator) As Double
        Dim abBytes(3) As Byte
        rng.GetBytes(abBytes)
        Return BitConverter.ToUInt32(abBytes, 0) / 4294967296.0
    End Function

End Class
