Imports System.Data.Odbc
Imports System.Net
Imports System.Text.RegularExpressions

' Issue 7: procedures, functions, triggers, their permissions and sessions, on a MariaDB database whose table,
' column and procedure grants go to a second account. Changes go through Execute.aspx as the pages' RunSql posts them.
Public Class RoutineTests
    Private Const Db As String = "t7_routines"
    Private ReadOnly browser As Site
    Private ReadOnly connectionId As String
    Private ReadOnly q As String

    Public Sub New()
        Site.NewDatabase(Db)
        Site.NewDatabase("t7_other")
        Site.Sql("CREATE PROCEDURE t7_elsewhere() SELECT 0", "t7_other")
        Site.Sql("CREATE TABLE t7_tab (id int PRIMARY KEY, name varchar(20))", Db)
        Site.Sql("CREATE PROCEDURE t7_proc() BEGIN SELECT 1 AS one; END", Db)
        Site.Sql("CREATE FUNCTION t7_func() RETURNS int RETURN 42", Db)
        Site.Sql("CREATE TRIGGER t7_trig BEFORE INSERT ON t7_tab FOR EACH ROW SET NEW.name = UPPER(NEW.name)", Db)
        Site.Sql("CREATE TABLE `t7_r&d` (i int)", Db)
        Site.Sql("CREATE TRIGGER `t7_r&d_trig` BEFORE INSERT ON `t7_r&d` FOR EACH ROW SET NEW.i = 1", Db)
        Site.Sql("CREATE PROCEDURE `t7_r&d_proc`() SELECT 1", Db)
        Site.Sql("DROP USER IF EXISTS 't7_user'@'%'")
        Site.Sql("CREATE USER 't7_user'@'%'")
        Site.Sql("GRANT SELECT, INSERT ON t7_routines.t7_tab TO 't7_user'@'%'")
        Site.Sql("GRANT UPDATE (name) ON t7_routines.t7_tab TO 't7_user'@'%'")
        Site.Sql("GRANT EXECUTE ON PROCEDURE t7_routines.t7_proc TO 't7_user'@'%'")
        connectionId = Site.AddConnection("t7_conn", Db)
        q = "connectionId=" & connectionId & "&db=" & Db
        browser = New Site("admin", "admin")
    End Sub

    ' What RunSql posts; Execute answers "1" or the error.
    Private Function Run(ByVal sql As String) As String
        Dim page = browser.Post("DbAdmin/Execute.aspx?db=" & Db, "hdnConnectionId", connectionId, "txtSqlCommand", sql)
        Return WebUtility.HtmlDecode(Regex.Match(page, "<textarea name=txtError>(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    ' The text area of viewProcedure.aspx with the CRLF line breaks a browser posts.
    Private Function Source(ByVal query As String) As String
        Dim page = browser.Get("DbAdmin/viewProcedure.aspx?" & q & query)
        Dim text = Regex.Match(page, "<textarea name=""txtSql""[^>]*>(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value
        Return WebUtility.HtmlDecode(text).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    ' What a permission page's Delete(i) posts: REVOKE and hdnDel<i> with its ? replaced by the object.
    Private Function Revoke(ByVal page As String, ByVal i As Integer, ByVal target As String) As String
        Dim value = WebUtility.HtmlDecode(Regex.Match(page, "name=hdnDel" & i & " value=""([^""]*)""").Groups(1).Value)
        Return Run("REVOKE " & value.Replace("?", target))
    End Function

    <Fact>
    Public Sub Job1_ProceduresListOpenChangeRunCreateAndDrop()
        Dim list = browser.Get("DbAdmin/viewSPs.aspx?" & q)
        Assert.Contains("&sp=t7_proc'", list)
        Assert.Contains("> t7_r&amp;d_proc</a>", list)
        Assert.DoesNotContain("t7_elsewhere", list)
        Dim sql = Source("&sp=t7_proc")
        Assert.StartsWith("DROP PROCEDURE IF EXISTS t7_proc" & vbCrLf & "GO" & vbCrLf & "CREATE PROCEDURE t7_proc()", sql)
        Assert.Equal("1", Run(sql.Replace("SELECT 1", "SELECT 2")))
        Assert.Equal("2", Site.Sql("CALL t7_proc()", Db).ToString())

        Dim template = Regex.Match(browser.Get("DbAdmin/addSp.aspx?" & q), """MySql"": ""(.*?)""").Groups(1).Value
        Assert.Equal("1", Run(template.Replace("\n", vbCrLf)))
        Assert.Equal("1", Run("DROP PROCEDURE `t7_proc`"))
        list = browser.Get("DbAdmin/viewSPs.aspx?" & q)
        Assert.Contains("&sp=NewProcedure'", list)
        Assert.DoesNotContain("&sp=t7_proc'", list)
    End Sub

    <Fact>
    Public Sub Job2_FunctionsListOpenAndDrop()
        Assert.Contains("type=f&connectionId=" & connectionId & "&db=" & Db & "&sp=t7_func'", browser.Get("DbAdmin/viewFunctions.aspx?" & q))
        Dim sql = Source("&sp=t7_func&type=f")
        Assert.Equal("DROP FUNCTION IF EXISTS t7_func" & vbCrLf & "GO" & vbCrLf & "CREATE FUNCTION t7_func() RETURNS int(11)" & vbCrLf & "RETURN 42;", sql)
        Assert.Equal("1", Run(sql.Replace("42", "43")))
        Assert.Equal("43", Site.Sql("SELECT t7_func()", Db).ToString())
        Assert.Equal("1", Run("DROP FUNCTION `t7_func`"))
        Assert.DoesNotContain("t7_func", browser.Get("DbAdmin/viewFunctions.aspx?" & q))
    End Sub

    <Fact>
    Public Sub Job3_TriggersListOpenAndDrop()
        Site.Sql("CREATE TABLE t (i int)", "t7_other")
        Site.Sql("CREATE TRIGGER t7_trig BEFORE INSERT ON t FOR EACH ROW SET NEW.i = 42", "t7_other")
        Dim list = browser.Get("DbAdmin/viewTriggers.aspx?" & q)
        Assert.Contains("type=t&connectionId=" & connectionId & "&db=" & Db & "&sp=t7_trig'", list)
        Assert.Contains("> t7_r&amp;d_trig</a></td><td align=center>t7_r&amp;d</td>", list)
        Dim sql = Source("&sp=t7_trig&type=t")
        Assert.StartsWith("DROP TRIGGER IF EXISTS t7_trig" & vbCrLf & "GO" & vbCrLf & "create trigger `t7_trig` BEFORE INSERT on `t7_tab`", sql)
        Assert.Equal("1", Run(sql.Replace("UPPER", "LOWER")))
        Site.Sql("INSERT INTO t7_tab VALUES (1, 'AbC')", Db)
        Assert.Equal("abc", Site.Sql("SELECT name FROM t7_tab", Db).ToString())
        Assert.Equal("1", Run("DROP TRIGGER `t7_trig`"))
        Assert.DoesNotContain("t7_trig", browser.Get("DbAdmin/viewTriggers.aspx?" & q))
    End Sub

    <Fact>
    Public Sub Job4_TableColumnAndProcedureGrantsListedAndRevoked()
        Dim url = "DbAdmin/viewSecurity.aspx?" & q & "&table=t7_tab"
        Dim page = browser.Get(url)
        Assert.Contains("value=""INSERT ON ? FROM &#39;t7_user&#39;@&#39;%&#39;""", page)
        Assert.Equal("1", Revoke(page, 0, "`t7_tab`"))
        Assert.Single(Regex.Matches(browser.Get(url), "&#39;t7_user&#39;@&#39;%&#39;</td>"))

        url = "DbAdmin/viewColumnSecurity.aspx?" & q & "&table=t7_tab&column=name"
        page = browser.Get(url)
        Assert.Contains("<td>UPDATE</td>", page)
        Assert.Equal("1", Revoke(page, 0, "(`name`) ON `t7_tab`"))
        Assert.DoesNotContain("t7_user", browser.Get(url))

        url = Regex.Match(browser.Get("DbAdmin/viewProcedure.aspx?" & q & "&sp=t7_proc"), "href=""(viewProcedureSecurity.aspx[^""]*)""").Groups(1).Value
        page = browser.Get("DbAdmin/" & url)
        Assert.Contains("<td>t7_user</td>", page)
        Assert.Equal("1", Revoke(page, 0, "`t7_proc`"))
        Assert.DoesNotContain("t7_user", browser.Get("DbAdmin/" & url))
    End Sub

    <Fact>
    Public Sub Job5_SessionsListedAndKilled()
        Using cn As New OdbcConnection(Site.Odbc & ";Database=" & Db)
            cn.Open()
            Dim id = New OdbcCommand("SELECT CONNECTION_ID()", cn).ExecuteScalar().ToString()
            Assert.Contains("onclick=""Delete('" & id & "')""", browser.Get("DbAdmin/viewSessions.aspx?" & q))
            Assert.Equal("1", Run("KILL " & id))
            Assert.DoesNotContain("Delete('" & id & "')", browser.Get("DbAdmin/viewSessions.aspx?" & q))
            Assert.ThrowsAny(Of Exception)(Sub() Call New OdbcCommand("SELECT 1", cn).ExecuteScalar())
        End Using
    End Sub
End Class
