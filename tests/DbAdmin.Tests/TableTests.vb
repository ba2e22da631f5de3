Imports System.Net
Imports System.Text.RegularExpressions

' Tables, views, columns, indexes, keys, statistics and the column profile, on the MariaDB database shop_db.
' The connection's own database is shop_home, so each page must follow the db of its URL, as the tree gives it.
Public Class TableTests
    ''' <summary>
    ''' The shared initializer runs once for the class, so shop_home and its connection are made
    ''' once and reused by every test.
    ''' </summary>
    Private Shared ReadOnly ConnectionId As String = NewConnection()
    ''' <summary>
    ''' Each test instance logs in afresh as admin.
    ''' </summary>
    Private ReadOnly Browser As New Site("admin", "admin")

    Private Shared Function NewConnection() As String
        Site.NewDatabase("shop_home")
        ' The connection points at shop_home, while every page asks for shop_db.
        Return Site.AddConnection("shop_conn", "shop_home")
    End Function

    ' Customers and their orders joined by a foreign key, an index on the orders, a view of the big ones.
    Public Sub New()
        ' Rebuilt for each test instance, so a test may drop tables, columns or views without
        ' affecting the next one.
        Site.NewDatabase("shop_db")
        ' Data: three customers and five orders with amounts 50, 150, 300, 300 and 20, customer
        ' ids 1, 1, 2, 3, 3, and note always NULL. ANALYZE refreshes the statistics that the
        ' statistics page lists.
        For Each statement In {
            "CREATE TABLE shop_customer (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(50) NOT NULL, city VARCHAR(30) DEFAULT 'Paris')",
            "CREATE TABLE shop_order (order_id INT AUTO_INCREMENT, line INT NOT NULL, customer_id INT, ship_to INT, amount DECIMAL(10,2)," &
                " note VARCHAR(20), PRIMARY KEY (order_id, line), CONSTRAINT fk_t5_customer FOREIGN KEY (customer_id) REFERENCES shop_customer (id))",
            "CREATE INDEX ix_t5_amount ON shop_order (amount)",
            "CREATE VIEW shop_big_orders AS SELECT order_id, amount FROM shop_order WHERE amount > 100",
            "INSERT INTO shop_customer (name, city) VALUES ('Ann', 'Oslo'), ('Bob', 'Oslo'), ('Cid', 'Rome')",
            "INSERT INTO shop_order (line, customer_id, amount) VALUES (1, 1, 50), (1, 1, 150), (1, 2, 300), (1, 3, 300), (1, 3, 20)",
            "ANALYZE TABLE shop_customer, shop_order"}
            Site.Sql(statement, "shop_db")
        Next
    End Sub

    Private Function Page(ByVal url As String) As String
        ' The extra arguments are joined with "&" if the URL already has a query, otherwise with
        ' "?"; for example, "viewTable.aspx?table=shop_order" gains "&connectionId=…&db=shop_db".
        Return Browser.Get("DbAdmin/" & url & If(url.Contains("?"), "&", "?") & "connectionId=" & ConnectionId & "&db=shop_db")
    End Function

    ' The href of the page's first link (single or double quoted) whose URL holds the text.
    Private Shared Function Link(ByVal page As String, ByVal text As String) As String
        ' The text is regex-escaped so "?" or "." match literally, and the result is "" when no
        ' link matches.
        Return Regex.Match(page, "href=['""]([^'""]*" & Regex.Escape(text) & "[^'""]*)['""]").Groups(1).Value
    End Function

    ' What the pages' RunSql posts; Execute answers "1" when the batch ran.
    Private Sub Run(ByVal sql As String)
        Assert.Contains("<textarea name=txtError>1</textarea>",
            Browser.Post("DbAdmin/Execute.aspx?db=shop_db", "hdnConnectionId", ConnectionId, "txtSqlCommand", sql))
    End Sub

    ' tables.js Pad for MySql: the part after a first dot in backticks.
    Private Shared Function Pad(ByVal name As String) As String
        ' For "shop_db.shop_customer", i is 7, giving "shop_db.`shop_customer`". With no dot, i is
        ' -1, so "x" becomes "`x`".
        Dim i = name.IndexOf(".")
        Return name.Substring(0, i + 1) & "`" & name.Substring(i + 1) & "`"
    End Function

    <Fact>
    Public Sub TablesWithRowsAndSpace_SortedByNameAndRows_DropTable()
        Dim list = Page("viewTables.aspx")
        ' shop_customer must show 3 rows, followed by two numeric space columns.
        Assert.Matches("shop_customer</a></td><td align=right>3</td><td align=right>\d+</td><td align=right>\d+</td>", list)
        Assert.DoesNotContain("shop_big_orders", list)
        ' The sort link's href starts at its query, so it is appended to the page name.
        list = Browser.Get("DbAdmin/viewTables.aspx" & Link(list, "sort=Name"))
        ' InRange checks that shop_customer is present and listed before shop_order.
        Assert.InRange(list.IndexOf("> shop_customer<"), 0, list.IndexOf("> shop_order<"))
        list = Browser.Get("DbAdmin/viewTables.aspx" & Link(list, "sort=Rows"))
        ' Sorted by rows, shop_order (5) must come before shop_customer (3).
        Assert.InRange(list.IndexOf("> shop_order<"), 0, list.IndexOf("> shop_customer<"))
        Assert.Contains("""DROP TABLE "" + Pad(Text(""dtName"" + i), sDbName, sDb)", list)
        Run("DROP TABLE `shop_order`")
        Assert.DoesNotContain("shop_order", Page("viewTables.aspx"))
    End Sub

    <Fact>
    Public Sub ColumnsWithKeyAndAutoAndIndexes_DropColumnAndIndex()
        ' A same-named table in another database, with a nullable line and an extra column, must
        ' not leak into pages that follow db=shop_db.
        Site.Sql("CREATE TABLE shop_order (line INT NULL, other_col INT)", Site.NewDatabase("shop_copy"))
        ' In shop_db, line is NOT NULL, so the nulls box must be unchecked.
        Assert.Contains("name=""chkNulls"" >", Page("viewColumn.aspx?table=shop_order&column=line&prime=1"))
        ' other_col exists only in shop_copy, so shop_db has no data type for it.
        Assert.Contains("name=""txtDataType"" value=""""", Page("viewColumn.aspx?table=shop_order&column=other_col&prime=1"))
        Dim table = Page("viewTable.aspx?table=shop_order")
        Assert.DoesNotContain("other_col", table)
        Assert.Matches("ColumnAuto.gif[^\n]*> order_id</a>", table)
        ' line is part of the primary key but not auto-increment, so it gets the key icon.
        Assert.Matches("ColumnKey.gif[^\n]*> line</a>", table)
        Assert.Contains(">ix_t5_amount</a>", table)
        Assert.Contains("sTable = ""`shop_order`""", table)
        Assert.Contains("""ALTER TABLE "" + sTable + "" DROP COLUMN "" + Quote(Text(""dtName"" + i), sDbName)", table)
        ' The column and index drops below are the statements these scripts build for MySql.
        Assert.Contains("""DROP INDEX "" + Quote(sIndex, sDbName) + "" ON "" + sTable", Browser.Get("DbAdmin/tables.js"))
        Run("ALTER TABLE `shop_order` DROP COLUMN `note`")
        Run("DROP INDEX `ix_t5_amount` ON `shop_order`")
        table = Page("viewTable.aspx?table=shop_order")
        Assert.DoesNotContain("> note</a>", table)
        Assert.DoesNotContain("ix_t5_amount", table)
    End Sub

    <Fact>
    Public Sub CreateTable_AddColumn_ChangeColumn()
        ' The new-table template must carry the MySql auto-increment key.
        Assert.Contains("AUTO_INCREMENT PRIMARY KEY", Page("addTable.aspx"))
        Run("CREATE TABLE NewTable (" & vbCrLf & "    Id int NOT NULL AUTO_INCREMENT PRIMARY KEY," & vbCrLf & "    Name varchar(50) NULL" & vbCrLf & ")")
        Assert.Contains("> NewTable</a>", Page("viewTables.aspx"))
        Dim form = Page("viewColumn.aspx?table=NewTable&prime=1")
        Assert.Contains("name=""txtColumnName"" value=""""", form)
        ' For database names starting "SQL" the script leaves out COLUMN; for MySql it keeps it.
        Assert.Contains("""ALTER TABLE "" + sTable + "" ADD "" + (sDbName.substring(0, 3) == ""SQL"" ? """" : ""COLUMN "") + sDef", form)
        Run("ALTER TABLE `NewTable` ADD COLUMN `Qty` int NOT NULL DEFAULT 0")
        form = Page("viewColumn.aspx?table=NewTable&column=Qty&prime=1")
        Assert.Contains("name=""txtDataType"" value=""int""", form)
        Assert.Contains("name=""txtDefault"" value=""0""", form)
        Run("ALTER TABLE `NewTable` MODIFY COLUMN `Name` varchar(80) NOT NULL DEFAULT 'x'")
        form = Page("viewColumn.aspx?table=NewTable&column=Name&prime=1")
        Assert.Contains("name=""txtSize"" value=""80""", form)
        ' The default is shown with its quotes, HTML-escaped.
        Assert.Contains("name=""txtDefault"" value=""&#39;x&#39;""", form)
        ' The column was changed to NOT NULL, so the box must be unchecked.
        Assert.Contains("name=""chkNulls"" >", form)
        Assert.Contains("name=""chkAuto"" checked", Page("viewColumn.aspx?table=NewTable&column=Id&prime=1"))
    End Sub

    <Fact>
    Public Sub CreateUniqueAndPlainIndex_ShowIndex()
        Dim form = Page("addIndex.aspx?table=shop_customer")
        ' The column picker must list the table's columns.
        Assert.Contains("<option value=""city"">city</option>", form)
        Assert.Contains("""INDEX "" + Quote(f.txtIndexName.value, sDbName)", form)
        Assert.Contains(""" ON "" + sTable + "" ("" + aColumns.join("", "") + "")""", form)
        Run("CREATE UNIQUE INDEX `ux_t5_name` ON `shop_customer` (`name`)")
        Run("CREATE INDEX `ix_t5_city` ON `shop_customer` (`name`, `city`)")
        Dim table = Page("viewTable.aspx?table=shop_customer")
        ' Each index shows the icon and title for its uniqueness.
        Assert.Contains("IndexC.gif' title=""Unique"">ux_t5_name</a>", table)
        Assert.Contains("Index.gif' title=""Non Unique"">ix_t5_city</a>", table)
        Dim index = Browser.Get("DbAdmin/" & Link(table, "index=ix_t5_city"))
        ' The second column of ix_t5_city is city.
        Assert.Contains("<td>ix_t5_city</td><td>2</td><td>city</td>", index)
    End Sub

    <Fact>
    Public Sub AddForeignKey_ListedOnBothTables_Drop()
        Dim form = Page("addFK.aspx?table=shop_order")
        ' ship_to has no key yet and must be offered as a referencing column.
        Assert.Contains("<option value=""ship_to"">", form)
        Assert.Contains("FOREIGN KEY ("" + Quote(f.selColumn.value, sDbName) + "") REFERENCES "" + Pad(f.selRefTable.value, sDbName, sDb)", form)
        ' The referenced table's option value may carry a database prefix, so Pad quotes only the
        ' part after the first dot.
        Dim referenced = Regex.Match(form, "<option value=""([^""]*shop_customer)""").Groups(1).Value
        ' The key-column request must answer with id as a 4-byte, non-null key column.
        Assert.Contains("<Name>id</Name> <ColumnSize>4</ColumnSize> <AllowDBNull>0</AllowDBNull> <IsKey>1</IsKey>",
            Page("addFK.aspx?table=" & Uri.EscapeDataString(referenced) & "&getKeyCols=1"))
        Run("ALTER TABLE `shop_order` ADD CONSTRAINT `fk_t5_ship` FOREIGN KEY (`ship_to`) REFERENCES " & Pad(referenced) & " (`id`)")
        Assert.Matches("(?s)Referenced Tables.*>shop_customer</a>.*id='dtFK\d'>fk_t5_ship<", Page("viewFKs.aspx?table=shop_order"))
        Dim keys = Page("viewFKs.aspx?table=shop_customer")
        ' The \1 back-reference ties the DeleteFK index to the same row's dtFK cell, so the drop
        ' acts on fk_t5_ship.
        Assert.Matches("(?s)Referencing Tables.*>shop_order</a>.*DeleteFK\((\d),true\).*id='dtFK\1'>fk_t5_ship<", keys)
        Assert.Contains("sDbName == ""MySql"" ? ""DROP FOREIGN KEY ?""", keys)
        Run("ALTER TABLE `shop_order` DROP FOREIGN KEY `fk_t5_ship`")
        Assert.DoesNotContain("fk_t5_ship", Page("viewFKs.aspx?table=shop_customer"))
    End Sub

    <Fact>
    Public Sub StatisticsListIndexStatistics()
        Dim stats = Browser.Get("DbAdmin/" & Link(Page("viewTable.aspx?table=shop_order"), "viewStatistics.aspx"))
        ' PRIMARY is unique (0) and holds line as its second column.
        Assert.Contains("<td>PRIMARY</td><td>0</td><td>2</td><td>line</td>", stats)
        ' The amount index is non-unique, ascending (A), BTREE, and is expected to report 5 after
        ' ANALYZE.
        Assert.Contains("<td>ix_t5_amount</td><td>1</td><td>1</td><td>amount</td><td>A</td><td>5</td><td>BTREE</td>", stats)
    End Sub

    <Fact>
    Public Sub ListViews_EditViewSql_DropView()
        ' A view name with "&" checks the HTML escaping in the list.
        Site.Sql("CREATE VIEW `shop_r&d` AS SELECT 1 AS x", "shop_db")
        Dim list = Page("viewViews.aspx")
        Assert.Contains("> shop_r&amp;d</a>", list)
        Assert.Contains("""DROP VIEW "" + Pad(Text(""dtName"" + i), sDbName, sDb)", list)
        Dim view = Browser.Get("DbAdmin/" & Link(list, "view=shop_big_orders"))
        Dim sql = WebUtility.HtmlDecode(Regex.Match(view, "(?s)<textarea name=""txtSql""[^>]*>(.*?)</textarea>").Groups(1).Value)
        ' The view source starts with a drop and GO before the CREATE, so running it replaces the
        ' view.
        Assert.StartsWith("DROP VIEW IF EXISTS `shop_big_orders`;" & vbCrLf & "GO" & vbCrLf & "CREATE ", sql)
        ' The view's second column, amount, is listed.
        Assert.Contains("id='dtName1'>amount</td>", view)
        Run(sql.Replace("> 100", "> 200"))
        ' The rebuilt view's text ends with the new filter, with ">" escaped.
        Assert.Contains("&gt; 200</textarea>", Page("viewView.aspx?view=shop_big_orders"))
        Run("DROP VIEW `shop_big_orders`")
        Assert.DoesNotContain("shop_big_orders", Page("viewViews.aspx"))
    End Sub

    <Fact>
    Public Sub ColumnProfile_ValuesWithCounts_SortedByValueAndCount()
        ' The order with amount 20 now has note 'R&D'; the other four stay NULL.
        Site.Sql("UPDATE shop_order SET note = 'R&D' WHERE amount = 20", "shop_db")
        ' The link is relative to the DbAdmin folder, so removing "../" makes it relative to the
        ' site root.
        Dim profile = Browser.Get(Link(Page("viewTable.aspx?table=shop_order"), "DbAnalyzer/viewTable.aspx").Replace("../", ""))
        Assert.Contains(">shop_order</td><td align=right>5</td>", profile)
        ' The amounts 20, 50, 150 and 300 give 4 distinct values, with min 20.00 and max 300.00.
        Assert.Contains(">amount</a></td><td align=right>4</td><td align=right>20.00</td><td align=right>300.00</td>", profile)
        Assert.Contains(">customer_id</a></td><td align=right>3</td><td align=right>1</td><td align=right>3</td>", profile)
        ' NULLs are not counted, so note has one distinct value, escaped as R&amp;D.
        Assert.Contains(">note</a></td><td align=right>1</td><td align=right>R&amp;D</td>", profile)
        Assert.Contains("<a target=_parent href='viewColumnStat.aspx?", profile)
        Dim values = Browser.Get("DbAnalyzer/" & Link(profile, "column=amount"))
        ' The first row after the header is 300.00, the only value appearing twice.
        Assert.Matches("Count</a>[^\n]*\n<tr ><td>300.00</td><td align=right>2</td>", values)
        values = Browser.Get("DbAnalyzer/viewColumnStat.aspx" & Link(values, "sort=Name"))
        ' Sorted by value, the smallest amount, 20.00 with count 1, comes first.
        Assert.Matches("Count</a>[^\n]*\n<tr ><td>20.00</td><td align=right>1</td>", values)
        values = Browser.Get("DbAnalyzer/viewColumnStat.aspx" & Link(values, "sort=DCount"))
        ' Sorted by count, 300.00 with its count of 2 leads.
        Assert.Matches("Count</a>[^\n]*\n<tr ><td>300.00</td>", values)
    End Sub
End Class
