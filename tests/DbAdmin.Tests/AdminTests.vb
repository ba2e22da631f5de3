' The admin menu, connections (with their test), app users and roles.
Public Class AdminTests

    ''' <summary>
    ''' The WHERE text goes into the SQL as given, and the count comes back as a string, which is
    ''' why the asserts compare with "1" and "0".
    ''' </summary>
    Private Shared Function Count(ByVal table As String, ByVal where As String) As String
        Return Site.Sql("SELECT COUNT(*) FROM " & table & " WHERE " & where, "DBAdmin").ToString()
    End Function

    ''' <summary>
    ''' Reads the id back by name, so the name must be new; the callers add a tick-based suffix.
    ''' </summary>
    Private Shared Function NewRole(ByVal name As String) As String
        Site.Sql("INSERT INTO Role (RoleName) VALUES ('" & name & "')", "DBAdmin")
        Return Site.Sql("SELECT RoleId FROM Role WHERE RoleName = '" & name & "'", "DBAdmin").ToString()
    End Function

    <Fact>
    Public Sub ConnectionIsAddedStoredEncryptedUpdatedGrantedAndDeleted()
        Dim db = Site.NewDatabase("admin_sample")
        Site.Sql("CREATE TABLE admin_table (id int)", db)
        ' TickCount Mod 100000 gives a suffix that changes between runs. TickCount can be
        ' negative, so the suffix may carry a minus sign.
        Dim name = "admin_conn" & Environment.TickCount Mod 100000
        Dim cs = Site.Odbc & ";Database=" & db
        Dim roleId = NewRole(name)
        Dim userId = Site.AddAppUser(name)
        Dim admin As New Site("admin", "admin")

        ' Id 0 with btnAdd adds the connection, and the page then lists its name as a link.
        Dim page = admin.Post("admin/connections.aspx", "hdnConnectionId", "0", "txtConnectionName", name, "selConnectionType", "4",
                              "selDBName", "MySql", "txtConnectionString", cs, "selSchemaName", "0", "btnAdd", "Add")
        Assert.Contains(">" & name & "</a>", page)
        Dim id = Site.Sql("SELECT ConnectionId FROM Connection WHERE ConnectionName = '" & name & "'", "DBAdmin").ToString()
        ' The stored string must not show the database name in clear, that is, it is kept
        ' encrypted.
        Assert.DoesNotContain(db, Site.Sql("SELECT ConnectionString FROM Connection WHERE ConnectionId = " & id, "DBAdmin").ToString())

        ' Posting only the id opens the connection for editing, where the string is shown
        ' decrypted.
        page = admin.Post("admin/connections.aspx", "hdnConnectionId", id)
        Assert.Contains("name=""txtConnectionString"" size=""100"" value=""" & cs & """", page)

        ' The new name holds & to check the HTML encoding, and this post grants the connection to
        ' both the role and the user.
        page = admin.Post("admin/connections.aspx", "hdnConnectionId", id, "txtConnectionName", name & "&b", "selConnectionType", "4",
                          "selDBName", "MySql", "txtConnectionString", cs, "selSchemaName", "0",
                          "selSelectedRoles", roleId, "selSelectedUsers", userId, "btnUpdate", "Update")
        Assert.Contains(name & "&amp;b</", page)
        ' A selSchemaName of 0 is stored as an empty SchemaName.
        Assert.Equal("1", Count("Connection", "ConnectionId = " & id & " AND ConnectionName = '" & name & "&b' AND SchemaName = '' AND DbName = 'MySql'"))
        Assert.Equal("1", Count("ConnectionRolePermission", "ConnectionId = " & id & " AND RoleId = " & roleId))
        Assert.Equal("1", Count("ConnectionUserPermission", "ConnectionId = " & id & " AND UserId = " & userId))

        admin.Post("admin/connections.aspx", "hdnConnectionId", id, "chkDelete", id, "btnDelete", "Delete")
        Assert.Equal("0", Count("Connection", "ConnectionId = " & id))
        ' The permission rows, the user and the role are removed here, since the test asserts only
        ' that the Connection row is gone.
        Site.Sql("DELETE FROM ConnectionRolePermission WHERE ConnectionId = " & id & "; DELETE FROM ConnectionUserPermission WHERE ConnectionId = " & id, "DBAdmin")
        Site.Sql("DELETE FROM AppUser WHERE UserId = " & userId, "DBAdmin")
        Site.Sql("DELETE FROM Role WHERE RoleId = " & roleId, "DBAdmin")
    End Sub

    <Fact>
    Public Sub ConnectionTestAnswersOneOrTheDriverError()
        Dim cs = Site.Odbc & ";Database=" & Site.NewDatabase("admin_test")
        Dim admin As New Site("admin", "admin")
        ' A working string answers 1 in txtError, while a wrong password brings back the driver's
        ' access-denied text.
        Assert.Contains("<textarea name=txtError>1</textarea>",
                        admin.Post("admin/connectiontest.aspx", "hdnConnectionString", cs, "hdnConnectionType", "4"))
        Assert.Contains("Access denied for user",
                        admin.Post("admin/connectiontest.aspx", "hdnConnectionString", cs.Replace("Password=dbadmin", "Password=wrong"), "hdnConnectionType", "4"))
    End Sub

    <Fact>
    Public Sub UserIsAddedLogsInIsUpdatedAndDeleted_DuplicateNameRefused()
        Dim name = "admin_user" & Environment.TickCount Mod 100000
        Dim roleId = NewRole(name)
        Dim admin As New Site("admin", "admin")

        Dim page = admin.Post("admin/user.aspx", "hdnUserId", "0", "txtUserName", name, "txtPassword", "pw1", "txtFirstName", "Ann",
                              "txtLastName", "Lee", "txtEmail", name & "@localhost", "selSelected", roleId, "btnAction", "Add")
        Assert.Contains(name & " is created.", page)
        Dim id = Site.Sql("SELECT UserId FROM AppUser WHERE UserName = '" & name & "'", "DBAdmin").ToString()
        Assert.Equal("1", Count("AppUser", "UserId = " & id & " AND FirstName = 'Ann' AND LastName = 'Lee' AND Email = '" & name & "@localhost' AND IsAdmin = 0"))
        Assert.Equal("1", Count("UserRole", "UserId = " & id & " AND RoleId = " & roleId))
        Dim login As New Site(name, "pw1")

        ' The double quote in the first name checks that the form shows it as &quot; while the
        ' table keeps it raw. chkIsAdmin makes the user an administrator.
        page = admin.Post("admin/user.aspx", "hdnUserId", id, "txtUserName", name, "txtPassword", "pw2", "txtFirstName", "A""B",
                          "txtLastName", "Lee", "txtEmail", name & "@localhost", "chkIsAdmin", "1", "btnAction", "Update")
        Assert.Contains(name & " is updated.", page)
        Assert.Contains("name=""chkIsAdmin"" value=""1"" checked", page)
        Assert.Contains("name=""txtFirstName"" value=""A&quot;B""", page)
        ' 'A""B' in this VB literal is 'A"B' in the SQL.
        Assert.Equal("1", Count("AppUser", "UserId = " & id & " AND FirstName = 'A""B' AND IsAdmin = 1"))
        ' The role page lists the user by first and last name.
        Assert.Contains(">A&quot;B Lee</OPTION>", admin.Get("admin/role.aspx"))
        login = New Site(name, "pw2")

        ' A second Add with the same user name is refused.
        Assert.Contains("Name is not unique.  Please choose another name.",
                        admin.Post("admin/user.aspx", "hdnUserId", "0", "txtUserName", name, "txtPassword", "x", "btnAction", "Add"))
        Assert.Contains("User is deleted.", admin.Post("admin/user.aspx", "hdnUserId", id, "chkDeleteUser", id, "btnAction", "Delete"))
        Assert.Equal("0", Count("AppUser", "UserId = " & id))
        Site.Sql("DELETE FROM Role WHERE RoleId = " & roleId, "DBAdmin")
    End Sub

    <Fact>
    Public Sub RoleIsAddedWithMembers_DuplicateNameAndDeletingItWithUsersRefused()
        Dim name = "admin_role" & Environment.TickCount Mod 100000
        Dim userId = Site.AddAppUser(name)
        Dim admin As New Site("admin", "admin")

        Dim page = admin.Post("admin/role.aspx", "hdnRoleId", "0", "txtRoleName", name, "selSelectedUser", userId, "btnAdd", "Add")
        Assert.Contains(">" & name & "</a>", page)
        Dim id = Site.Sql("SELECT RoleId FROM Role WHERE RoleName = '" & name & "'", "DBAdmin").ToString()
        Assert.Equal("1", Count("UserRole", "RoleId = " & id & " AND UserId = " & userId))

        Assert.Contains("Name is not unique.  Please choose another name.",
                        admin.Post("admin/role.aspx", "hdnRoleId", "0", "txtRoleName", name, "btnAdd", "Add"))
        ' A role that has a member cannot be deleted, and its row stays.
        Assert.Contains("You cannot delete role that has users.",
                        admin.Post("admin/role.aspx", "hdnRoleId", id, "chkDelete", id, "btnDelete", "Delete"))
        Assert.Equal("1", Count("Role", "RoleId = " & id))

        ' Updating without selSelectedUser leaves the role with no users, after which the delete
        ' goes through.
        admin.Post("admin/role.aspx", "hdnRoleId", id, "txtRoleName", name, "btnUpdate", "Update")
        admin.Post("admin/role.aspx", "hdnRoleId", id, "chkDelete", id, "btnDelete", "Delete")
        Assert.Equal("0", Count("Role", "RoleId = " & id))
        Site.Sql("DELETE FROM AppUser WHERE UserId = " & userId, "DBAdmin")
    End Sub

    <Fact>
    Public Sub AdminPagesSendNonAdminToDesign_MenuListsThemForAdmin()
        Dim name = "admin_plain" & Environment.TickCount Mod 100000
        Dim userId = Site.AddAppUser(name)
        Dim plain As New Site(name, "admin")
        ' Each admin page sends a non-administrator on to design.aspx, which is checked through
        ' the final URL.
        For Each page In {"connections", "user", "role"}
            plain.Get("admin/" & page & ".aspx")
            Assert.EndsWith("DbAdmin/design.aspx", plain.LastUrl)
        Next

        Dim admin As New Site("admin", "admin")
        Assert.Contains("src=""../admin/list.aspx""", admin.Get("DbAdmin/design.aspx"))
        Dim menu = admin.Get("admin/list.aspx")
        ' base target main makes the menu links open in the main frame.
        Assert.Contains("<base target=""main"">", menu)
        For Each link In {"connections.aspx", "user.aspx", "role.aspx", "../changePassword.aspx"}
            Assert.Contains("href=""" & link & """", menu)
        Next
        Site.Sql("DELETE FROM AppUser WHERE UserId = " & userId, "DBAdmin")
    End Sub
End Class
