Imports System.IO

' Log in, first start, log out, forgotten and changed passwords.
Public Class LoginTests

    ''' <summary>
    ''' The stored password is "admin", so this test expects the login check to refuse the
    ''' upper-case "ADMIN" and then accept the lower-case one.
    ''' </summary>
    <Fact>
    Public Sub LoginLandsOnDesignAndWrongPasswordIsRefused_BothAttemptsLogged()
        ' Taking the tick count modulo 100000 gives a suffix that changes between runs; for
        ' example, 123456789 gives "login56789". The exact LoginAttempt counts below need a fresh
        ' name, because AddAppUser clears only AppUser rows and leaves LoginAttempt rows.
        Dim user = "login" & Environment.TickCount Mod 100000
        Site.AddAppUser(user)
        Dim page = New Site().Post("login.aspx", "txtUserName", user, "txtPassword", "ADMIN", "btnLogin", "Login")
        Assert.Contains("User cannot be logged in.", page)
        ' The constructor logs in and asserts the redirect to design.aspx, and that page must then
        ' point to the analyzer tree.
        Dim browser As New Site(user, "admin")
        Assert.Contains("analyzertree.aspx", browser.Get("DbAdmin/design.aspx"))
        Assert.Equal("1", Site.Sql("SELECT COUNT(*) FROM LoginAttempt WHERE Login = '" & user & "' AND Success = 0", "DBAdmin").ToString())
        Assert.Equal("1", Site.Sql("SELECT COUNT(*) FROM LoginAttempt WHERE Login = '" & user & "' AND Success = 1", "DBAdmin").ToString())
    End Sub

    <Fact>
    Public Sub FirstStartCreatesTablesAndSeedsAdmin()
        ' Dropping all seven app tables works here because the assembly turns off parallel test
        ' runs, so no other test is using them at that moment.
        For Each table In {"UserRole", "AppUser", "Role", "Connection", "ConnectionRolePermission", "ConnectionUserPermission", "LoginAttempt"}
            Site.Sql("DROP TABLE IF EXISTS `" & table & "`", "DBAdmin")
        Next
        Call New Site().Get("login.aspx")
        ' A count of exactly seven means the first request rebuilt every dropped table and the
        ' schema holds no other table.
        Assert.Equal("7", Site.Sql("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'DBAdmin'").ToString())
        ' Building the Site asserts that the login succeeds, which proves the admin/admin account
        ' was seeded again.
        Dim admin As New Site("admin", "admin")
    End Sub

    <Fact>
    Public Sub LogoutEndsTheSession()
        Dim browser As New Site("admin", "admin")
        browser.Get("logout.aspx")
        browser.Get("DbAdmin/design.aspx")
        ' Redirects are followed, so LastUrl holds the final address; after logout, the protected
        ' page must have sent the browser back to the login page.
        Assert.Contains("login.aspx", browser.LastUrl)
    End Sub

    <Fact>
    Public Sub ForgotPasswordMailsKnownAddressOnly()
        Dim user = "forgot" & Environment.TickCount Mod 100000
        Site.AddAppUser(user)
        Dim before = Directory.GetFiles("/tmp/dbadmin-mail").Length
        ' AddAppUser stores the user name at localhost as the email, so this address is a known
        ' one.
        Dim page = New Site().Post("forgotPassword.aspx", "txtEmail", user & "@localhost")
        Assert.Contains("sent to " & user & "@localhost", page)
        ' Single fails unless exactly one mail in the folder names this user, which is another
        ' reason for the fresh name.
        Dim mail = Directory.GetFiles("/tmp/dbadmin-mail").Select(Function(f) File.ReadAllText(f)).
            Where(Function(t) t.Contains("Your user Id is: " & user)).Single()
        Assert.Contains("Your password is: admin", mail)
        Assert.Contains("cannot be found", New Site().Post("forgotPassword.aspx", "txtEmail", "nobody@nowhere"))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheCurrentOne()
        Dim user = "change" & Environment.TickCount Mod 100000
        Site.AddAppUser(user)
        Dim page = New Site().Post("changePassword.aspx", "txtUserName", user, "txtPassword", "wrong", "txtNewPassword1", "n3w", "btnChange", "Change")
        Assert.Contains("User cannot be authenticated.", page)
        ' After the wrong current password is refused, the same request with the right one must go
        ' through.
        page = New Site().Post("changePassword.aspx", "txtUserName", user, "txtPassword", "admin", "txtNewPassword1", "n3w", "btnChange", "Change")
        Assert.Contains("Password is changed.", page)
        Dim browser As New Site(user, "n3w")
        ' Once the password is changed, the new one logs in and the old one must be refused.
        Assert.Contains("User cannot be logged in.", New Site().Post("login.aspx", "txtUserName", user, "txtPassword", "admin", "btnLogin", "Login"))
    End Sub
End Class
