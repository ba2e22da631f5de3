' The database tree, the database pages and the SQL runner.
Public Class TreeTests

    ''' <summary>
    ''' Every database object below is created in this one database, and it is also the name the
    ''' tree pages and the created connection show.
    ''' </summary>
    Private Const Db As String = "tree_db"
    ''' <summary>
    ''' Holds the connection id after the first setup, so every test in the class shares a single
    ''' database and connection; the setup runs again only while this is Nothing.
    ''' </summary>
    Private Shared _connectionId As String

    ' One database with a table, view, procedure, function and trigger, and a type-4 connection to it.
    Private Shared Function Connection() As String
        ' The objects are created only on the first call, so later tests must not drop or change
        ' them.
        If _connectionId Is Nothing Then
            Site.NewDatabase(Db)
            Site.Sql("CREATE TABLE tree_items (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(20) NOT NULL)", Db)
            Site.Sql("CREATE VIEW tree_v AS SELECT name FROM tree_items", Db)
            Site.Sql("CREATE PROCEDURE tree_p() SELECT 1", Db)
            Site.Sql("CREATE FUNCTION tree_f() RETURNS INT RETURN 1", Db)
            ' The trigger gives type 5 of the tree something to list; assigning NEW.name to itself
            ' leaves inserted rows unchanged.
            Site.Sql("CREATE TRIGGER tree_tr BEFORE INSERT ON tree_items FOR EACH ROW SET NEW.name = NEW.name", Db)
            _connectionId = Site.AddConnection("tree_db", Db)
        End If
        Return _connectionId
    End Function

    ' Posts SQL to Execute.aspx as dbadmin.js's RunSql does; returns the text handed to FrameLoaded.
    Private Shared Function RunSql(ByVal browser As Site, ByVal sql As String, ByVal connectionId As String, Optional ByVal database As String = "") As String
        ' The connection id travels as the hidden form field hdnConnectionId and the database in
        ' the query string; when the database is omitted, db is sent empty.
        Dim page = browser.Post("DbAdmin/Execute.aspx?db=" & database, "hdnConnectionId", connectionId, "txtSqlCommand", sql)
        ' Singleline lets the match run across line breaks in a multi-line error, and HtmlDecode
        ' turns entities back into plain text for the assertions; a success comes back as "1".
        Return Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(page, "<textarea name=txtError>(.*)</textarea>", Text.RegularExpressions.RegexOptions.Singleline).Groups(1).Value)
    End Function

    <Fact>
    Public Sub NonAdminTreeListsGrantedConnectionDatabasesFoldersAndColumns()
        Dim id = Connection()
        ' A second connection that is never granted to tree_user, so the single OPTION asserted
        ' below proves the list holds only granted connections.
        Site.AddConnection("tree_notgranted", Db)
        Dim userId = Site.AddAppUser("tree_user")
        ' Admin re-saves the first connection with every form field, adding the new user's id in
        ' selSelectedUsers to grant it that connection.
        Call New Site("admin", "admin").Post("admin/connections.aspx", "hdnConnectionId", id, "txtConnectionName", "tree_db",
            "selConnectionType", "4", "selDBName", "MySql", "txtConnectionString", Site.Odbc & ";Database=" & Db,
            "selSchemaName", "0", "selSelectedUsers", userId, "btnUpdate", "Update")
        Dim browser As New Site("tree_user", "admin")

        Dim page = browser.Get("DbAdmin/analyzertree.aspx")
        Assert.Contains("<OPTION selected value=""" & id & """>tree_db</OPTION>", page)
        ' Exactly one OPTION means the ungranted tree_notgranted connection is left out.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(page, "<OPTION ").Count)
        Assert.Contains("> tree_db</span>", page)
        Assert.Contains("> information_schema</span>", page)

        ' The type values 1 to 6 and "logins" pick the folders asserted below; the id value 3 is
        ' echoed into the generated element ids, as in tdTbl3_0 and SelectTable(3,0).
        Dim url = "DbAdmin/analyzertree.aspx?connectionId=" & id & "&db=" & Db & "&id=3&type="
        Assert.Contains("id='tdTbl3_0' class=Hand  onclick='SelectTable(3,0)'", browser.Get(url & "1"))
        Assert.Contains(">tree_items</td>", browser.Get(url & "1"))
        Assert.Contains("tree_v</td>", browser.Get(url & "2"))
        Assert.Contains(">tree_p</td>", browser.Get(url & "3"))
        Assert.Contains(">tree_f</td>", browser.Get(url & "4"))
        Assert.Contains(">tree_tr</td>", browser.Get(url & "5"))
        Assert.Contains(">dbadmin</td>", browser.Get(url & "6"))
        Assert.Contains("id='tdLogin0'", browser.Get(url & "logins"))

        ' Asking for a table returns its columns as XML rather than a folder listing.
        Dim xml = browser.Get("DbAdmin/analyzertree.aspx?connectionId=" & id & "&db=" & Db & "&table=tree_items")
        Assert.Contains("<column><Name>id</Name> <ColumnSize>4</ColumnSize> <AllowDBNull>0</AllowDBNull> <IsKey>1</IsKey> <IsAutoIncrement>1</IsAutoIncrement>", xml)
        ' ColumnSize 80 for VARCHAR(20): 20 characters times 4 bytes per utf8mb4 character gives
        ' 80, while the INT id reports 4.
        Assert.Contains("<Name>name</Name> <ColumnSize>80</ColumnSize> <AllowDBNull>0</AllowDBNull> <IsKey>0</IsKey> <IsAutoIncrement>0</IsAutoIncrement>", xml)
    End Sub

    <Fact>
    Public Sub DatabasesListCharacterSetAndCollation_DatabaseShowsCreateText()
        Dim id = Connection()
        Dim browser As New Site("admin", "admin")
        Dim page = browser.Get("DbAdmin/viewDatabases.aspx?connectionId=" & id)
        ' The database row carries the character set and collation in their own centred cells.
        Assert.Contains("db=tree_db'><img src='../images/database_blue.gif' border='0' width=14 height=18> tree_db</a></td><td align=center>utf8mb4</td><td align=center>utf8mb4_general_ci</td>", page)
        Assert.Contains("CREATE DATABASE `tree_db` /*!40100 DEFAULT CHARACTER SET utf8mb4", browser.Get("DbAdmin/viewDB.aspx?connectionId=" & id & "&db=" & Db))
    End Sub

    <Fact>
    Public Sub AddDatabaseCreatesItAndDeleteDropsIt()
        Dim id = Connection()
        ' Dropping first keeps a leftover from an earlier run from making the CREATE fail.
        Site.Sql("DROP DATABASE IF EXISTS tree_added")
        Dim browser As New Site("admin", "admin")
        Assert.Contains("name=""txtDatabaseName""", browser.Get("DbAdmin/addDatabase.aspx?connectionId=" & id))
        ' No database is passed, so the statement runs with an empty db in the query string.
        Assert.Equal("1", RunSql(browser, "CREATE DATABASE `tree_added`", id))
        Assert.Contains("> tree_added</a>", browser.Get("DbAdmin/viewDatabases.aspx?connectionId=" & id))
        Assert.Equal("1", RunSql(browser, "DROP DATABASE `tree_added`", id))
        Assert.DoesNotContain("> tree_added</a>", browser.Get("DbAdmin/viewDatabases.aspx?connectionId=" & id))
    End Sub

    <Fact>
    Public Sub ExecuteRunsGoBatchesOnChosenDatabaseAndAnswersErrors()
        Dim id = Connection()
        Dim browser As New Site("admin", "admin")
        ' Starts from no table, so the CREATE in the first batch can succeed.
        Site.Sql("DROP TABLE IF EXISTS tree_run", Db)
        Assert.Contains("Execute SQL tree_db", browser.Get("DbAdmin/Execute.aspx?connectionId=" & id & "&db=" & Db))
        ' The GO lines split the text into two batches; one "1" answer and the stored 7 show both
        ' batches ran, in order, on tree_db.
        Assert.Equal("1", RunSql(browser, "CREATE TABLE tree_run (a INT)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO tree_run VALUES (7)" & vbCrLf & "GO" & vbCrLf, id, Db))
        Assert.Equal("7", Site.Sql("SELECT a FROM tree_run", Db).ToString())
        ' A failing statement returns the server's own error message through the same textarea.
        Assert.Contains("You have an error in your SQL syntax", RunSql(browser, "SELEC 1", id, Db))
    End Sub

    <Fact>
    Public Sub OleDbConnectionListsDatabasesAndTables()
        ' Called only for its side effect of creating tree_db and its objects.
        Connection()
        ' The third argument 1 makes this connection differ from the one Connection() creates.
        Dim id = Site.AddConnection("tree_oledb", Db, 1)
        Dim browser As New Site("admin", "admin")
        ' Posting selConnectionId chooses the connection the tree loads.
        Assert.Contains("> tree_db</span>", browser.Post("DbAdmin/analyzertree.aspx", "selConnectionId", id))
        Assert.Contains(">tree_items</td>", browser.Get("DbAdmin/analyzertree.aspx?connectionId=" & id & "&db=" & Db & "&id=0&type=1"))
    End Sub

    <Fact>
    Public Sub ConnectionNotGrantedLoadsNothing()
        Dim id = Connection()
        ' The user exists but is never added to the connection's selected users.
        Site.AddAppUser("tree_nogrant")
        Dim browser As New Site("tree_nogrant", "admin")
        Dim page = browser.Post("DbAdmin/analyzertree.aspx", "selConnectionId", id)
        Assert.DoesNotContain("<OPTION", page)
        Assert.DoesNotContain("tree_db", page)
        ' Even a direct folder URL with the connection id lists no tables for this user.
        Assert.DoesNotContain("tree_items", browser.Get("DbAdmin/analyzertree.aspx?connectionId=" & id & "&db=" & Db & "&id=0&type=1"))
        Assert.DoesNotContain("id='dtName", browser.Get("DbAdmin/viewDatabases.aspx?connectionId=" & id))
    End Sub
End Class
