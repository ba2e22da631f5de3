Imports System.Data.Odbc
Imports System.Net
Imports System.Text.RegularExpressions

' Procedures, functions, triggers, their permissions and sessions, on a MariaDB database whose table,
' column and procedure grants go to a second account. Changes go through Execute.aspx as the pages' RunSql posts them.
Public Class RoutineTests
    ''' <summary>
    ''' Every page URL and every direct SQL call in these tests targets this database.
    ''' </summary>
    Private Const Db As String = "routines_db"
    Private ReadOnly browser As Site
    Private ReadOnly connectionId As String
    Private ReadOnly q As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from freshly dropped and
    ''' recreated databases, routines and grants.
    ''' </summary>
    Public Sub New()
        Site.NewDatabase(Db)
        ' The second database holds a procedure that must never show in the lists of the first.
        Site.NewDatabase("routines_other")
        Site.Sql("CREATE PROCEDURE routines_elsewhere() SELECT 0", "routines_other")
        Site.Sql("CREATE TABLE routines_tab (id int PRIMARY KEY, name varchar(20))", Db)
        Site.Sql("CREATE PROCEDURE routines_proc() BEGIN SELECT 1 AS one; END", Db)
        Site.Sql("CREATE FUNCTION routines_func() RETURNS int RETURN 42", Db)
        Site.Sql("CREATE TRIGGER routines_trig BEFORE INSERT ON routines_tab FOR EACH ROW SET NEW.name = UPPER(NEW.name)", Db)
        ' Names containing "&" check that lists escape them as "&amp;".
        Site.Sql("CREATE TABLE `routines_r&d` (i int)", Db)
        Site.Sql("CREATE TRIGGER `routines_r&d_trig` BEFORE INSERT ON `routines_r&d` FOR EACH ROW SET NEW.i = 1", Db)
        Site.Sql("CREATE PROCEDURE `routines_r&d_proc`() SELECT 1", Db)
        ' The second account gets SELECT and INSERT on the table, UPDATE on one column and EXECUTE
        ' on one procedure, one grant per security page tested.
        Site.Sql("DROP USER IF EXISTS 'routines_user'@'%'")
        Site.Sql("CREATE USER 'routines_user'@'%'")
        Site.Sql("GRANT SELECT, INSERT ON routines_db.routines_tab TO 'routines_user'@'%'")
        Site.Sql("GRANT UPDATE (name) ON routines_db.routines_tab TO 'routines_user'@'%'")
        Site.Sql("GRANT EXECUTE ON PROCEDURE routines_db.routines_proc TO 'routines_user'@'%'")
        connectionId = Site.AddConnection("routines_conn", Db)
        ' Appended to every page URL, for example "connectionId=12&db=routines_db".
        q = "connectionId=" & connectionId & "&db=" & Db
        browser = New Site("admin", "admin")
    End Sub

    ' What RunSql posts; Execute answers "1" or the error.
    Private Function Run(ByVal sql As String) As String
        ' This returns "" when the page has no txtError area; the lazy, single-line match keeps
        ' multi-line errors whole.
        Dim page = browser.Post("DbAdmin/Execute.aspx?db=" & Db, "hdnConnectionId", connectionId, "txtSqlCommand", sql)
        Return WebUtility.HtmlDecode(Regex.Match(page, "<textarea name=txtError>(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    ' The text area of viewProcedure.aspx with the CRLF line breaks a browser posts.
    Private Function Source(ByVal query As String) As String
        Dim page = browser.Get("DbAdmin/viewProcedure.aspx?" & q & query)
        Dim text = Regex.Match(page, "<textarea name=""txtSql""[^>]*>(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value
        ' Turning CRLF into LF first and then every LF into CRLF makes endings uniform:
        ' "a\r\nb\nc" becomes "a\r\nb\r\nc", with no doubled CR.
        Return WebUtility.HtmlDecode(text).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    ' What a permission page's Delete(i) posts: REVOKE and hdnDel<i> with its ? replaced by the object.
    Private Function Revoke(ByVal page As String, ByVal i As Integer, ByVal target As String) As String
        ' For example, the decoded value "INSERT ON ? FROM 'routines_user'@'%'" with target
        ' "`routines_tab`" runs "REVOKE INSERT ON `routines_tab` FROM 'routines_user'@'%'".
        Dim value = WebUtility.HtmlDecode(Regex.Match(page, "name=hdnDel" & i & " value=""([^""]*)""").Groups(1).Value)
        Return Run("REVOKE " & value.Replace("?", target))
    End Function

    <Fact>
    Public Sub ProceduresListOpenChangeRunCreateAndDrop()
        Dim list = browser.Get("DbAdmin/viewSPs.aspx?" & q)
        Assert.Contains("&sp=routines_proc'", list)
        Assert.Contains("> routines_r&amp;d_proc</a>", list)
        Assert.DoesNotContain("routines_elsewhere", list)
        Dim sql = Source("&sp=routines_proc")
        ' The script drops, then recreates, with GO lines splitting the batches that Execute runs
        ' in turn.
        Assert.StartsWith("DROP PROCEDURE IF EXISTS routines_proc" & vbCrLf & "GO" & vbCrLf & "CREATE PROCEDURE routines_proc()", sql)
        Assert.Equal("1", Run(sql.Replace("SELECT 1", "SELECT 2")))
        ' CALL returning 2 shows the whole edited script ran, not only the DROP.
        Assert.Equal("2", Site.Sql("CALL routines_proc()", Db).ToString())

        ' The template is a quoted string with literal \n escapes, which are turned into real line
        ' breaks before running it.
        Dim template = Regex.Match(browser.Get("DbAdmin/addSp.aspx?" & q), """MySql"": ""(.*?)""").Groups(1).Value
        Assert.Equal("1", Run(template.Replace("\n", vbCrLf)))
        Assert.Equal("1", Run("DROP PROCEDURE `routines_proc`"))
        list = browser.Get("DbAdmin/viewSPs.aspx?" & q)
        ' The template creates a procedure named NewProcedure, which the list must now show.
        Assert.Contains("&sp=NewProcedure'", list)
        Assert.DoesNotContain("&sp=routines_proc'", list)
    End Sub

    <Fact>
    Public Sub FunctionsListOpenAndDrop()
        Assert.Contains("type=f&connectionId=" & connectionId & "&db=" & Db & "&sp=routines_func'", browser.Get("DbAdmin/viewFunctions.aspx?" & q))
        Dim sql = Source("&sp=routines_func&type=f")
        ' Exact text: the return type comes back as int(11) and the body gains a closing
        ' semicolon.
        Assert.Equal("DROP FUNCTION IF EXISTS routines_func" & vbCrLf & "GO" & vbCrLf & "CREATE FUNCTION routines_func() RETURNS int(11)" & vbCrLf & "RETURN 42;", sql)
        Assert.Equal("1", Run(sql.Replace("42", "43")))
        Assert.Equal("43", Site.Sql("SELECT routines_func()", Db).ToString())
        Assert.Equal("1", Run("DROP FUNCTION `routines_func`"))
        Assert.DoesNotContain("routines_func", browser.Get("DbAdmin/viewFunctions.aspx?" & q))
    End Sub

    <Fact>
    Public Sub TriggersListOpenAndDrop()
        ' A trigger with the same name in the other database must not be the one listed or opened.
        Site.Sql("CREATE TABLE t (i int)", "routines_other")
        Site.Sql("CREATE TRIGGER routines_trig BEFORE INSERT ON t FOR EACH ROW SET NEW.i = 42", "routines_other")
        Dim list = browser.Get("DbAdmin/viewTriggers.aspx?" & q)
        Assert.Contains("type=t&connectionId=" & connectionId & "&db=" & Db & "&sp=routines_trig'", list)
        Assert.Contains("> routines_r&amp;d_trig</a></td><td align=center>routines_r&amp;d</td>", list)
        Dim sql = Source("&sp=routines_trig&type=t")
        ' The rebuilt source must name the trigger's table in this database, not the other one.
        Assert.StartsWith("DROP TRIGGER IF EXISTS routines_trig" & vbCrLf & "GO" & vbCrLf & "create trigger `routines_trig` BEFORE INSERT on `routines_tab`", sql)
        Assert.Equal("1", Run(sql.Replace("UPPER", "LOWER")))
        Site.Sql("INSERT INTO routines_tab VALUES (1, 'AbC')", Db)
        ' The trigger now lower-cases names, so 'AbC' is stored as 'abc'.
        Assert.Equal("abc", Site.Sql("SELECT name FROM routines_tab", Db).ToString())
        Assert.Equal("1", Run("DROP TRIGGER `routines_trig`"))
        Assert.DoesNotContain("routines_trig", browser.Get("DbAdmin/viewTriggers.aspx?" & q))
    End Sub

    <Fact>
    Public Sub TableColumnAndProcedureGrantsListedAndRevoked()
        Dim url = "DbAdmin/viewSecurity.aspx?" & q & "&table=routines_tab"
        Dim page = browser.Get(url)
        Assert.Contains("value=""INSERT ON ? FROM &#39;routines_user&#39;@&#39;%&#39;""", page)
        ' Revoking the first listed grant (INSERT) must leave a single row for the account, its
        ' SELECT.
        Assert.Equal("1", Revoke(page, 0, "`routines_tab`"))
        Assert.Single(Regex.Matches(browser.Get(url), "&#39;routines_user&#39;@&#39;%&#39;</td>"))

        url = "DbAdmin/viewColumnSecurity.aspx?" & q & "&table=routines_tab&column=name"
        page = browser.Get(url)
        Assert.Contains("<td>UPDATE</td>", page)
        ' The target carries both the column list and the ON clause, giving a column-level REVOKE.
        Assert.Equal("1", Revoke(page, 0, "(`name`) ON `routines_tab`"))
        Assert.DoesNotContain("routines_user", browser.Get(url))

        ' The procedure's security page is reached through the link on its source page, with the
        ' query that link carries.
        url = Regex.Match(browser.Get("DbAdmin/viewProcedure.aspx?" & q & "&sp=routines_proc"), "href=""(viewProcedureSecurity.aspx[^""]*)""").Groups(1).Value
        page = browser.Get("DbAdmin/" & url)
        Assert.Contains("<td>routines_user</td>", page)
        Assert.Equal("1", Revoke(page, 0, "`routines_proc`"))
        Assert.DoesNotContain("routines_user", browser.Get("DbAdmin/" & url))
    End Sub

    <Fact>
    Public Sub SessionsListedAndKilled()
        ' This is a separate server session whose id must appear on the sessions page.
        Using cn As New OdbcConnection(Site.Odbc & ";Database=" & Db)
            cn.Open()
            Dim id = New OdbcCommand("SELECT CONNECTION_ID()", cn).ExecuteScalar().ToString()
            Assert.Contains("onclick=""Delete('" & id & "')""", browser.Get("DbAdmin/viewSessions.aspx?" & q))
            Assert.Equal("1", Run("KILL " & id))
            Assert.DoesNotContain("Delete('" & id & "')", browser.Get("DbAdmin/viewSessions.aspx?" & q))
            ' After KILL, the server has closed this connection, so any further command on it must
            ' throw.
            Assert.ThrowsAny(Of Exception)(Sub() Call New OdbcCommand("SELECT 1", cn).ExecuteScalar())
        End Using
    End Sub
End Class
