Imports System.Text.RegularExpressions

' Server users, logins and roles on MariaDB. users_user has SELECT, INSERT on users_db and the global PROCESS.
Public Class UserTests

    ''' <summary>
    ''' Recreates users_user from scratch on every call so each test starts from the same
    ''' privileges, and drops users_login, which a test creates.
    ''' </summary>
    Private Shared Function Prepare() As String
        Site.NewDatabase("users_db")
        Site.Sql("DROP USER IF EXISTS 'users_user'@'%', 'users_login'@'%'")
        Site.Sql("CREATE USER 'users_user'@'%' IDENTIFIED BY 'pw'")
        Site.Sql("GRANT SELECT, INSERT ON users_db.* TO 'users_user'@'%'")
        Site.Sql("GRANT PROCESS ON *.* TO 'users_user'@'%'")
        Return Site.AddConnection("users_users", "users_db")
    End Function

    ' The checked/unchecked icons of the list row that links to the given name, as Y and N.
    Private Shared Function Icons(ByVal page As String, ByVal link As String) As String
        ' Splitting on "<tr" yields one piece per table row; the quote after the link stops a
        ' longer name from matching, and Single fails the test if no row, or more than one,
        ' matches.
        Dim row = Regex.Split(page, "<tr").Single(Function(r) r.Contains(link & "'"))
        ' Each icon becomes Y when checked and N when the "un" group matched, so checked then
        ' unchecked icons give "YN".
        Return String.Join("", Regex.Matches(row, "images/(un)?checked").Cast(Of Match)().Select(Function(m) If(m.Groups(1).Success, "N", "Y")))
    End Function

    <Fact>
    Public Sub UsersListShowsDatabasePrivileges()
        Dim id = Prepare()
        Dim page = New Site("admin", "admin").Get("DbAdmin/viewUsers.aspx?connectionId=" & id & "&db=users_db")
        ' Ten icons, with only the first two ticked, matching the SELECT and INSERT granted in
        ' Prepare.
        Assert.Equal("YYNNNNNNNN", Icons(page, "user=users_user"))
    End Sub

    <Fact>
    Public Sub UserPrivilegeUntickedAndUpdatedChangesMysqlDb()
        Dim id = Prepare()
        Dim browser As New Site("admin", "admin")
        Dim url = "DbAdmin/viewUser.aspx?connectionId=" & id & "&db=users_db&user=users_user"
        Assert.Contains("name='chkInsert' id='chkInsert' type=checkbox value='Y' checked", browser.Get(url))
        ' Only chkSelect is posted; checkboxes left out of the form count as unticked, so INSERT
        ' is revoked.
        Dim page = browser.Post(url, "chkSelect", "Y", "btnUpdate", "Update")
        Assert.Contains("name='chkSelect' id='chkSelect' type=checkbox value='Y' checked", page)
        Assert.Contains("name='chkInsert' id='chkInsert' type=checkbox value='Y'>", page)
        ' Reads the flags straight from mysql.db, where CONCAT of Select_priv and Insert_priv
        ' gives "YN".
        Assert.Equal("YN", Site.Sql("SELECT CONCAT(Select_priv, Insert_priv) FROM mysql.db WHERE User = 'users_user' AND Db = 'users_db'").ToString())

        ' A user with no row for the database yet gets the boxes, and Update inserts the row.
        Site.Sql("CREATE USER 'users_login'@'%'")
        ' Reuses the same page URL for the user that has no mysql.db row yet.
        url = url.Replace("user=users_user", "user=users_login")
        ' hdnNew=1 marks that no row exists, and posting it back makes Update insert instead of
        ' change.
        Assert.Contains("<input type='hidden' name='hdnNew' value='1'>", browser.Get(url))
        browser.Post(url, "chkSelect", "Y", "hdnNew", "1", "btnUpdate", "Update")
        Assert.Equal("YN", Site.Sql("SELECT CONCAT(Select_priv, Insert_priv) FROM mysql.db WHERE User = 'users_login' AND Db = 'users_db'").ToString())
    End Sub

    <Fact>
    Public Sub LoginsListShowsGlobalPrivileges_AddLoginCreatesAndDeleteDrops()
        Dim id = Prepare()
        Dim browser As New Site("admin", "admin")
        Dim list = "DbAdmin/viewLogins.aspx?connectionId=" & id & "&db=users_db"
        ' Fourteen global icons with only the ninth ticked, from the single global PROCESS grant
        ' made in Prepare.
        Assert.Equal("NNNNNNNNYNNNNN", Icons(browser.Get(list), "login=users_user"))
        Assert.Contains("CREATE USER '", browser.Get("DbAdmin/addLogin.aspx?connectionId=" & id & "&db=users_db"))
        ' What addLogin's Create() and viewLogins' Delete(i) post.
        Assert.Contains(">1</textarea>", browser.Post("DbAdmin/Execute.aspx?db=users_db", "hdnConnectionId", id, "txtSqlCommand", "CREATE USER 'users_login' IDENTIFIED BY 'pw'"))
        Dim page = browser.Get(list)
        ' The row number in dtName varies, so only a digit run is required before the login link.
        Assert.Matches("<td id='dtName\d+'><a href='viewLogin_MySql.aspx[^']*login=users_login'", page)
        Assert.Contains(">1</textarea>", browser.Post("DbAdmin/Execute.aspx?db=users_db", "hdnConnectionId", id, "txtSqlCommand", "DROP USER 'users_login'"))
        ' After the DROP, no row links to the login any more.
        Assert.DoesNotContain("login=users_login'", browser.Get(list))
    End Sub

    <Fact>
    Public Sub LoginGlobalPrivilegesShown_SaveRefusedByMariaDbLeavesThem()
        Dim id = Prepare()
        Dim browser As New Site("admin", "admin")
        Dim url = "DbAdmin/viewLogin_MySql.aspx?connectionId=" & id & "&db=users_db&login=users_user"
        Dim checkedProcess = "name='chkProcess' id='chkProcess' type=checkbox value='Y' checked"
        Dim page = browser.Get(url)
        Assert.Contains(checkedProcess, page)
        ' A single " checked " in the page means Process is the only global privilege shown
        ' ticked.
        Assert.Equal(1, Regex.Matches(page, " checked ").Count)
        ' Unticking Process runs the code's "update mysql.user", which MariaDB refuses (a view since 10.4); the
        ' error is dropped and the page shows the unchanged privileges again.
        page = browser.Post(url, "btnUpdate", "Update")
        Assert.Contains(checkedProcess, page)
        ' The server still holds the privilege, confirming the refused save changed nothing.
        Assert.Equal("Y", Site.Sql("SELECT Process_priv FROM mysql.user WHERE User = 'users_user'").ToString())
    End Sub
End Class
