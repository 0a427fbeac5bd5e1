''' <summary>
''' Drives the logon pages through Browser. The default browser gets the logon form, while the other
''' user agent gets only a page naming the required browsers and cannot log on. Admin's first logon
''' reports an expired password, and after the change only the new password works. Wrong passwords
''' and wrong old passwords are refused, and a user ID with an apostrophe goes through logon and a
''' password change. Logoff ends the session, so Main.aspx shows the logon form again.
''' </summary>
<Collection("App")>
Public Class LogonTests
    Private ReadOnly App As AppFixture

    Public Sub New(ByVal App As AppFixture)
        Me.App = App
    End Sub

    <Fact>
    Public Sub StartsWithTheLogonForm()
        Dim Page As String = New Browser(App.Port).Get("Logon.aspx")
        Assert.Contains("Please Log On", Page)
        Assert.Contains("Copyright &copy; 2003", Page)
        ' another browser gets only the page that names the browsers it needs
        Dim Other As New Browser(App.Port, UserAgent:="Mozilla/5.0 (X11; Linux x86_64) Chrome/120.0")
        Page = Other.Get("Logon.aspx")
        Assert.Contains("This application requires", Page)
        Assert.DoesNotContain("Please Log On", Page)
        ' Credentials posted from that agent still never reach the welcome page.
        Assert.DoesNotContain("Welcome To", Other.Post("Logon.aspx", "UserID", "boss", "Password", "admin"))
    End Sub

    <Fact>
    Public Sub FirstLogonAsksForANewPasswordThenTheNewOneLogsOn()
        Dim User As New Browser(App.Port)
        Assert.Contains("*** Your Password Has Expired ***", User.Post("Logon.aspx", "UserID", "admin", "Password", "admin"))
        Dim Page As String = User.Post("ChangePassword.aspx", "OldPassword", "admin", "NewPassword", "n3w pass", "ConfirmNewPassword", "n3w pass")
        Assert.Contains("Your password has been changed.", Page)
        Assert.Contains("Welcome To", Page)
        Browser.LogOn(App.Port, "admin", "n3w pass")
        ' After the change, the old password gives Invalid Logon.
        Assert.Contains("*** Invalid Logon ***", New Browser(App.Port).Post("Logon.aspx", "UserID", "admin", "Password", "admin"))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim Page As String = New Browser(App.Port).Post("Logon.aspx", "UserID", "boss", "Password", "wrong")
        Assert.Contains("*** Invalid Logon ***", Page)
        Assert.DoesNotContain("Welcome To", Page)
    End Sub

    <Fact>
    Public Sub ChangePasswordAfterLogonRefusesAWrongOldPassword()
        Dim User As New Browser(App.Port)
        ' Setting ChangePassword to "on" leads to the change form instead of the welcome page.
        Dim Page As String = User.Post("Logon.aspx", "UserID", "boss", "Password", "admin", "ChangePassword", "on")
        Assert.Contains("Change Password", Page)
        Assert.DoesNotContain("Welcome To", Page)
        Page = User.Post("ChangePassword.aspx", "OldPassword", "wrong", "NewPassword", "x", "ConfirmNewPassword", "x")
        Assert.Contains("*** Incorrect Old Password ***", Page)
        ' The Expired value from the query string is echoed HTML-encoded in the hidden field.
        Assert.Contains("NAME=Expired VALUE='It&#39;s'", User.Get("ChangePassword.aspx?Expired=It%27s"))
        Browser.LogOn(App.Port, "boss", "admin")

        ' a user ID with an apostrophe
        App.AddUser("o'neil")
        User = New Browser(App.Port)
        Assert.Contains("Change Password", User.Post("Logon.aspx", "UserID", "o'neil", "Password", "admin", "ChangePassword", "on"))
        ' The doubled apostrophe is the SQL escape. The logon stamped LastLogonDate even though it
        ' stopped at the change form.
        Assert.NotEqual("NULL", AppFixture.Sql("SELECT LastLogonDate FROM Users WHERE UserID='o''neil'"))
        Assert.Contains("Your password has been changed.", User.Post("ChangePassword.aspx", "OldPassword", "admin", "NewPassword", "n3w", "ConfirmNewPassword", "n3w"))
        Browser.LogOn(App.Port, "o'neil", "n3w")
    End Sub

    <Fact>
    Public Sub LogoffEndsTheSession()
        Dim User As Browser = Browser.LogOn(App.Port, "boss", "admin")
        Assert.Contains("You Are Now Logged Off", User.Get("Logoff.aspx"))
        Dim Page As String = User.Get("Main.aspx")
        Assert.Contains("Please Log On", Page)
        Assert.DoesNotContain("Welcome To", Page)
    End Sub
End Class
