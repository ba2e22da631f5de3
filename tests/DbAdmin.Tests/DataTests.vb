Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

' Export a table, upload files into it, and save the tables list as Excel, on a MariaDB table with text,
' number, date and NULL values.
Public Class DataTests
    Private Const Db As String = "data_db"
    Private ReadOnly browser As Site
    Private ReadOnly connectionId As String
    Private ReadOnly q As String

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this setup runs before every test.
    ''' </summary>
    Public Sub New()
        Site.NewDatabase(Db)
        ' A table name that SQL must quote.
        Site.Sql("CREATE TABLE `my items` (id int, name varchar(50), price decimal(8,2), born date)", Db)
        ' Row 1 holds a comma and double quotes (VB's "" is one quote) to test quoting; row 2 is
        ' NULL in every column except id.
        Site.Sql("INSERT INTO `my items` VALUES (1, 'Apple, ""red""', 1.50, '2024-01-15'), (2, NULL, NULL, NULL)", Db)
        connectionId = Site.AddConnection("data_conn", Db)
        ' The space in the table name is sent as %20.
        q = "?connectionId=" & connectionId & "&db=" & Db & "&table=my%20items"
        browser = New Site("admin", "admin")
    End Sub

    ''' <summary>
    ''' Gives the whole table as one string: rows ordered by id and joined by ;, columns joined by
    ''' |, NULL spelled out. The setup data gives 1|Apple, "red"|1.50|2024-01-15;2|NULL|NULL|NULL.
    ''' </summary>
    Private Function Rows() As String
        Return Site.Sql("SELECT GROUP_CONCAT(CONCAT_WS('|', id, IFNULL(name, 'NULL'), IFNULL(price, 'NULL'), IFNULL(born, 'NULL')) ORDER BY id SEPARATOR ';') FROM `my items`", Db) & ""
    End Function

    ' Posts the upload form as a browser does: multipart, with the page's view state and the file in File1.
    Private Function Upload(ByVal fileName As String, ByVal data As String, ParamArray pairs As String()) As String
        Dim page = browser.Get("DbAdmin/UploadData.aspx" & q)
        Dim form As New MultipartFormDataContent()
        ' The view state read from the GET is posted back, as the page's own form would post it.
        form.Add(New StringContent(Regex.Match(page, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value), """__VIEWSTATE""")
        ' pairs alternates field name and value.
        For i = 0 To pairs.Length - 1 Step 2
            form.Add(New StringContent(pairs(i + 1)), """" & pairs(i) & """")
        Next
        form.Add(New ByteArrayContent(Encoding.UTF8.GetBytes(data)), """File1""", """" & fileName & """")
        Dim text = browser.Send("DbAdmin/UploadData.aspx" & q, form).Content.ReadAsStringAsync().Result
        ' Only the text of divError comes back, so an empty string means the upload reported no
        ' error.
        Return Regex.Match(text, "<div id=""divError""[^>]*>(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub ExportWritesEveryRowInEachFormat()
        Assert.Contains("name=""hdnCsvLineTerm""", browser.Get("DbAdmin/ExportTable.aspx" & q))
        ' Each case gives the export mode, the header flag, the field terminator (c for comma, t
        ' for tab), the line terminator and the expected text. A value with a comma or quote is
        ' quoted with its inner quotes doubled, NULL becomes empty, and dates read MM/dd/yyyy
        ' except in the SQL output.
        For Each v In {
            ({"csv", "1", "c", "CrLf", "id,name,price,born" & vbCrLf & "1,""Apple, """"red"""""",1.50,01/15/2024" & vbCrLf & "2,,," & vbCrLf}),
            ({"csv", "", "t", "Lf", "1" & vbTab & """Apple, """"red""""""" & vbTab & "1.50" & vbTab & "01/15/2024" & vbLf & "2" & vbTab & vbTab & vbTab & vbLf}),
            ({"csv", "1", "t", "Cr", "id" & vbTab & "name" & vbTab & "price" & vbTab & "born" & vbCr & "1" & vbTab & """Apple, """"red""""""" & vbTab & "1.50" & vbTab & "01/15/2024" & vbCr & "2" & vbTab & vbTab & vbTab & vbCr}),
            ({"xml", "", "", "", "<row>" & vbCrLf & "<id>1</id>" & vbCrLf & "<name>Apple, &quot;red&quot;</name>" & vbCrLf & "<price>1.50</price>" & vbCrLf & "<born>01/15/2024</born>" & vbCrLf & "</row>" & vbCrLf & "<row>" & vbCrLf & "<id>2</id>" & vbCrLf & "<name></name>" & vbCrLf & "<price></price>" & vbCrLf & "<born></born>" & vbCrLf & "</row>" & vbCrLf & "</data>"}),
            ({"htm", "", "", "", "<th>id</th><th>name</th><th>price</th><th>born</th></tr>" & vbCrLf & "<tr>" & vbCrLf & "<td>1</td>" & vbCrLf & "<td>Apple, &quot;red&quot;</td>" & vbCrLf & "<td>1.50</td>" & vbCrLf & "<td>01/15/2024</td>" & vbCrLf & "</tr>" & vbCrLf & "<tr>" & vbCrLf & "<td>2</td>" & vbCrLf & "<td></td>" & vbCrLf & "<td></td>" & vbCrLf & "<td></td>" & vbCrLf & "</tr>" & vbCrLf & "</table>"}),
            ({"xls", "", "", "", "<td>Apple, &quot;red&quot;</td>"}),
            ({"sql", "", "", "", "INSERT INTO `my items` (id, name, price, born) VALUES (1, 'Apple, ""red""', 1.50, '2024-01-15 00:00:00')" & vbCrLf & "INSERT INTO `my items` (id, name, price, born) VALUES (2, NULL, NULL, NULL)" & vbCrLf})}
            Dim response = browser.Send("DbAdmin/ExportTable.aspx" & q, New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"hdnTable", "my items"}, {"hdnConnectionId", connectionId}, {"hdnExportMode", v(0)}, {"hdnCsvTop", v(1)}, {"hdnCsvFieldTerm", v(2)}, {"hdnCsvLineTerm", v(3)}}))
            Dim text = response.Content.ReadAsStringAsync().Result
            ' The space in the file name is sent as +.
            Assert.Equal("attachment; filename=my+items." & v(0), response.Content.Headers.ContentDisposition.ToString())
            Assert.Equal(If(v(0) = "xls", "application/vnd.ms-excel", "application/octet-stream"), response.Content.Headers.ContentType.MediaType)
            ' csv and sql output must match in full; the other formats only need to contain the
            ' fragment.
            If v(0) = "csv" OrElse v(0) = "sql" Then Assert.Equal(v(4), text) Else Assert.Contains(v(4), text)
        Next
    End Sub

    <Fact>
    Public Sub UploadLoadsCsvAndXmlWithAndWithoutTruncating()
        ' Header row in another order than the table's, a quoted value running over two lines, an empty date.
        Assert.Equal("", Upload("a.csv", "name,id,born" & vbCrLf & """x, """"y"""" w" & vbCrLf & "z"",10,2024-02-01" & vbCrLf & "kiwi,11," & vbCrLf,
            "selFieldTerm", "c", "chkTop", "1", "chkTruncate", "1", "selMaxErrors", "10"))
        ' Columns are matched by the header's names, the missing price and the empty date become
        ' NULL, the line break stays inside the value, and chkTruncate leaves only these two rows.
        Assert.Equal("10|x, ""y"" w" & vbCrLf & "z|NULL|2024-02-01;11|kiwi|NULL|NULL", Rows())
        ' Without chkTop the first line is data, and without chkTruncate the row is appended after
        ' the two earlier ones; 3.5 is stored as 3.50.
        Assert.Equal("", Upload("b.txt", "20" & vbTab & "fig" & vbTab & "3.5" & vbTab & "2020-05-05" & vbCrLf, "selFieldTerm", "t", "selMaxErrors", "10"))
        Assert.EndsWith(";11|kiwi|NULL|NULL;20|fig|3.50|2020-05-05", Rows())
        ' The price missing from the row becomes NULL, and &amp; is read as &.
        Assert.Equal("", Upload("c.xml", "<data><row><id>30</id><name>a &amp; b</name><born>2022-02-02</born></row></data>", "chkTruncate", "1", "selMaxErrors", "10"))
        Assert.Equal("30|a & b|NULL|2022-02-02", Rows())
        ' Elements named in another case than the columns, and one that names no column.
        Assert.Equal("", Upload("e.xml", "<data><row><ID>40</ID><colour>red</colour><NAME>e</NAME></row></data>", "chkTruncate", "1", "selMaxErrors", "10"))
        ' Element names match columns regardless of case, and colour is ignored.
        Assert.Equal("40|e|NULL|NULL", Rows())
    End Sub

    <Fact>
    Public Sub ExcelUploadLeavesNoEmptyFileInTheTempFolder()
        ' Counts tmp*.tmp files in the temp folder before and after. The upload's own result is
        ' not checked, only that no such file is left behind.
        Dim before = Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Length
        Upload("f.xls", "x", "chkTop", "1", "selMaxErrors", "10")
        Assert.Equal(before, Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Length)
    End Sub

    <Fact>
    Public Sub UploadStopsWhenFailedRowsReachMaxErrorsAndShowsThem()
        ' The ids x and <b>y</b> fail. With selMaxErrors 2 the upload stops at the second failure,
        ' so 6,d is never inserted and only 5,b remains.
        Dim errors = Upload("d.csv", "x,a,1,2024-01-01" & vbCrLf & "5,b,1,2024-01-01" & vbCrLf & "<b>y</b>,c,1,2024-01-01" & vbCrLf & "6,d,1,2024-01-01" & vbCrLf,
            "selFieldTerm", "c", "chkTruncate", "1", "selMaxErrors", "2")
        Assert.Equal(2, Regex.Matches(errors, "SQL: INSERT INTO `my items`").Count)
        ' Failed values are shown HTML-encoded.
        Assert.Contains("&lt;b&gt;y&lt;/b&gt;", errors)
        Assert.Equal("5|b|1.00|2024-01-01", Rows())
    End Sub

    <Fact>
    Public Sub TablesListSavesAsExcel()
        Dim page = browser.Get("DbAdmin/viewTables.aspx" & q)
        ' SaveAsExcel is called with the table's id and the report name.
        Assert.Contains("SaveAsExcel('tblSpace', 'Tables')", page)
        ' What SaveAsExcel posts: the outer HTML of the list's table.
        Dim response = browser.Send("DbAdmin/Excel1.aspx", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"hdnExcel", Regex.Match(page, "<table id='tblSpace'.*?</table>", RegexOptions.Singleline).Value}, {"hdnReportName", "Tables"}}))
        Assert.Equal("attachment; filename=Tables.xls", response.Content.Headers.ContentDisposition.ToString())
        ' Line breaks are removed so that the pattern can span the whole table wrapped in BODY.
        Assert.Matches("<BODY><table id='tblSpace'.*my items</a>.*</table></BODY>", response.Content.ReadAsStringAsync().Result.Replace(vbCrLf, ""))
    End Sub
End Class
