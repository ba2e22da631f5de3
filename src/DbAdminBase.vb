Imports System.Data.OleDb
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Base of the DbAdmin pages: the target connection the page works on, and the HTML tables the pages draw.
''' </summary>
Public Class DbAdminBase
    Inherits RpBase

    ''' <summary>
    ''' Id of the target connection. SetConnection does nothing while it is blank, and
    ''' GetSimpleTable puts it into the links of the stat column.
    ''' </summary>
    Public sConnectionId As String = ""
    ''' <summary>
    ''' Decrypted string of the target connection. SetConnection sets it, UpdateConnectionStringDb
    ''' may point it at another database, and every query helper below connects with it.
    ''' </summary>
    Public sConnectionString As String = ""
    ''' <summary>
    ''' Server kind read from the Connection row. With JET, DB2 or ORA, UpdateConnectionStringDb
    ''' leaves the string alone. MySql, ORA and DB2 change the quote characters that QuoteName uses.
    ''' </summary>
    Public sDbName As String = ""
    ''' <summary>
    ''' Passed to DbManager together with the string. GetTableKeyColumnsOra uses the ODBC classes
    ''' when it is 4 and the OLE DB ones for any other value.
    ''' </summary>
    Public iConnectionType As Integer
    Public sSchemaName As String = ""
    Public sDatabaseName As String = ""
    Public sTableName As String = ""

    ' Settings read by GetSimpleTable.
    Public oColumnInfo As Hashtable
    ''' <summary>
    ''' Column whose value each row's delete icon passes to Delete(value). When it is set, it wins
    ''' over bDeleteRow.
    ''' </summary>
    Public sDeleteColumn As String = ""
    Public bDeleteRow As Boolean = False
    ''' <summary>
    ''' Column whose non-empty cells become links that call EnableRow with the opposite of YES/NO.
    ''' </summary>
    Public sEnableColumn As String = ""
    Public bShowSort As Boolean = False
    ''' <summary>
    ''' Column whose non-empty cells link to viewStatData.aspx, carrying the connection, database
    ''' and table, and the cell's value as name.
    ''' </summary>
    Public sStatColumn As String = ""

    ''' <summary>
    ''' Loads sConnectionId's connection, when the signed-in user may use it: administrators every one,
    ''' others those granted to one of their roles or to themselves.
    ''' </summary>
    Public Sub SetConnection()
        ' With no id every field keeps its value, so sConnectionString stays blank unless it was
        ' set before.
        If Trim(sConnectionId) = "" Then Exit Sub

        Dim oConn As New OleDbConnection(CStr(Application("connectionString")))
        ' The row comes back only when @IsAdmin is 1, or when the id is granted to one of the
        ' user's roles or to the user directly. An unknown or ungranted id yields no row.
        Dim oCmd As New OleDbCommand("SELECT ConnectionString, ConnectionType, DbName, SchemaName FROM Connection" & _
            " WHERE ConnectionId = ? AND (? = 1 OR ConnectionId IN (" & _
            "SELECT p.ConnectionId FROM UserRole u INNER JOIN ConnectionRolePermission p ON u.RoleId = p.RoleId WHERE u.UserId = ?" & _
            " UNION SELECT ConnectionId FROM ConnectionUserPermission WHERE UserId = ?))", oConn)
        Dim iUserId As Integer = Val(Session("UserId") & "")
        ' OLE DB binds parameters by position, not by name, so they must be added in the order of
        ' the four ? marks; that is why the user id goes in twice. Val turns a non-numeric id into
        ' 0.
        oCmd.Parameters.AddWithValue("@ConnectionId", CInt(Val(sConnectionId)))
        oCmd.Parameters.AddWithValue("@IsAdmin", IIf(Session("IsAdmin") = True, 1, 0))
        oCmd.Parameters.AddWithValue("@UserId", iUserId)
        oCmd.Parameters.AddWithValue("@UserId2", iUserId)

        oConn.Open()
        ' CloseConnection makes the oDr.Close below also close oConn.
        Dim oDr As OleDbDataReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
        ' When no row comes back every field is left unchanged, so an ungranted user is left with
        ' whatever sConnectionString held before, blank by default.
        If oDr.Read() Then
            ' The string is stored encrypted and is decrypted here before use.
            sConnectionString = New Encoder().Decrypt(oDr.GetValue(0) & "")
            iConnectionType = CInt(oDr.GetValue(1))
            sDbName = oDr.GetValue(2) & ""
            sSchemaName = oDr.GetValue(3) & ""
        End If
        oDr.Close()
    End Sub

    ''' <summary>
    ''' Points sConnectionString at sDatabaseName (the request's db when blank). JET, DB2 and ORA strings stay.
    ''' </summary>
    Public Sub UpdateConnectionStringDb()
        ' An explicit sDatabaseName wins; otherwise the db value of the query string is used. With
        ' neither of them, or with no connection string, nothing changes.
        If Trim(sDatabaseName) = "" Then sDatabaseName = Request.QueryString("db") & ""
        If Trim(sDatabaseName) = "" Or sConnectionString = "" Then Exit Sub
        If sDbName = "JET" Or sDbName = "DB2" Or sDbName = "ORA" Then Exit Sub

        Dim sKey As String = "Database"
        ' Initial Catalog is replaced when the string has it, otherwise Database. For example,
        ' Server=s;Initial Catalog=a;User ID=u with database b becomes Server=s;Initial
        ' Catalog=b;User ID=u.
        If Regex.IsMatch(sConnectionString, "(^|;)\s*Initial Catalog\s*=", RegexOptions.IgnoreCase) Then sKey = "Initial Catalog"
        Dim oKey As New Regex("(^|;)\s*" & sKey & "\s*=[^;]*", RegexOptions.IgnoreCase)
        If oKey.IsMatch(sConnectionString) Then
            ' $1 keeps the leading semicolon or the start of the string. A $ in the name is
            ' doubled so that Regex.Replace takes it literally. The count 1 changes only the first
            ' match.
            sConnectionString = oKey.Replace(sConnectionString, "$1" & sKey & "=" & sDatabaseName.Replace("$", "$$"), 1)
        Else
            ' When neither key is present, the pair is appended: Driver=x; with database b becomes
            ' Driver=x;Database=b.
            sConnectionString = sConnectionString.TrimEnd(";"c) & ";" & sKey & "=" & sDatabaseName
        End If
    End Sub

    ''' <summary>
    ''' The value of a key of sConnectionString (case-insensitive); "" when it is not there.
    ''' </summary>
    Public Function GetConnectionStringValue(ByVal sKey As String) As String
        Dim sPair As String
        ' The first pair whose trimmed key matches wins, and pieces with no = or starting with =
        ' are skipped. For example, key database on Server=s; Database = d gives d.
        For Each sPair In sConnectionString.Split(";"c)
            Dim i As Integer = sPair.IndexOf("="c)
            If i > 0 AndAlso String.Compare(sPair.Substring(0, i).Trim(), sKey.Trim(), True) = 0 Then
                Return sPair.Substring(i + 1).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A table or column as SQL names it. A name cannot be a parameter, so each part of schema.table is
    ''' quoted the server's way with its closing quote doubled; for example, my`t becomes `my``t` on MySql.
    ''' A part that PadColumnName already quoted, and that holds no lone closing quote, stays as it is.
    ''' </summary>
    Public Function QuoteName(ByVal sName As String) As String
        ' Square brackets are used for every kind except MySql, which gets backticks, and ORA or
        ' DB2, which get double quotes.
        Dim sOpen As String = "["
        Dim sClose As String = "]"
        If sDbName = "MySql" Then
            sOpen = "`" : sClose = "`"
        ElseIf sDbName = "ORA" Or sDbName = "DB2" Then
            sOpen = """" : sClose = """"
        End If
        ' The name is split at the first dot only, so a.b.c gives the parts a and b.c, and the
        ' second dot ends up inside that part's quotes.
        Dim aParts() As String = sName.Split(New Char() {"."c}, 2)
        Dim i As Integer
        For i = 0 To aParts.Length - 1
            Dim sPart As String = aParts(i)
            ' A part is kept when it is wrapped in the quotes and, once doubled closing quotes are
            ' removed, holds no closing quote inside. So [my t] stays as it is, while [a]b] is
            ' quoted again as [[a]]b]]].
            If Not (sPart.Length > 1 AndAlso sPart.StartsWith(sOpen) AndAlso sPart.EndsWith(sClose) AndAlso _
                    sPart.Substring(1, sPart.Length - 2).Replace(sClose & sClose, "").IndexOf(sClose) = -1) Then
                aParts(i) = sOpen & sPart.Replace(sClose, sClose & sClose) & sClose
            End If
        Next
        Return Join(aParts, ".")
    End Function

    ''' <summary>
    ''' Gives the arrow image only for the column named in sCurrentSort, compared case-sensitively.
    ''' </summary>
    Public Function GetSortIcon(ByVal sColumn As String, ByVal sCurrentSort As String) As String
        If sColumn <> sCurrentSort Then Return ""
        Return "<img src='../images/arrow.gif' width=9 height=9 border=0>"
    End Function

    ''' <summary>
    ''' GetTable runs sSql over the target connection. If it returns Nothing, the table overload
    ''' below gives an empty string.
    ''' </summary>
    Public Function GetSimpleTable(ByVal sSql As String) As String
        Return GetSimpleTable(New DbManager(Application).GetTable(sSql, sConnectionString, iConnectionType))
    End Function

    Public Function GetFilterTable(ByVal sSql As String, ByVal sRowFilter As String) As String
        ' All rows are fetched first and then filtered in memory; sRowFilter is a DataView
        ' expression, not SQL.
        Dim oView As New DataView(New DbManager(Application).GetTable(sSql, sConnectionString, iConnectionType))
        oView.RowFilter = sRowFilter
        Return GetSimpleTable(oView.ToTable())
    End Function

    ''' <summary>
    ''' One header of column names and one row per record. Delete and enable cells call the page's
    ''' Delete(value), DeleteRow(cell) and EnableRow(cell, value); sortable headers post hdnSort.
    ''' </summary>
    Public Function GetSimpleTable(ByVal oTable As DataTable) As String
        Dim sb As New StringBuilder
        ' hdnSort holds the sort expression that the last header click posted.
        Dim sSort As String = Request.Form("hdnSort") & ""
        Dim sName As String
        Dim sValue As String
        Dim sClass As String = ""
        Dim i As Integer
        Dim oColumn As DataColumn

        If oTable Is Nothing Then Return ""
        sb.Append("<table border=1 cellspacing=1 width='100%'><tr>")
        For Each oColumn In oTable.Columns
            sName = oColumn.ColumnName
            sb.Append("<th")
            If Not oColumnInfo Is Nothing AndAlso oColumnInfo.ContainsKey(sName) Then
                sb.Append(" title=""" & Server.HtmlEncode(oColumnInfo(sName)) & """")
            End If
            If bShowSort Then
                ' Names that are not all word characters are bracketed to form a sort expression.
                ' Clicking the current sort column adds DESC, so a column sorted by id becomes id
                ' DESC, and id DESC becomes id again.
                sValue = IIf(Regex.IsMatch(sName, "^\w+$"), sName, "[" & sName & "]")
                sValue = sValue & IIf(sSort = sValue, " DESC", "")
                ' Single quotes are escaped because the value sits in a JavaScript string inside
                ' the attribute.
                sb.Append(" class=Hand onclick=""var f=document.forms[0];f.hdnSort.value='" & sValue.Replace("'", "\'") & "';f.submit()""")
            End If
            ' The icon compares the bare name, so a sort of [my col] DESC marks the column my col.
            sb.Append(">" & Server.HtmlEncode(sName) & GetSortIcon(sName, Trim(Replace(Replace(Replace(sSort, " DESC", ""), "[", ""), "]", ""))) & "</th>")
        Next
        If sDeleteColumn <> "" Or bDeleteRow Then sb.Append("<th>Delete</th>")
        sb.Append("</tr>" & vbCrLf)

        For Each oRow As DataRow In oTable.Rows
            ' Rows alternate: the first has no class, the second Shade, and so on, switched at the
            ' end of each row.
            sb.Append("<tr" & sClass & ">")
            For i = 0 To oTable.Columns.Count - 1
                sName = oTable.Columns(i).ColumnName
                ' & "" turns DBNull into an empty string, so a NULL shows as &nbsp; and never
                ' becomes an enable or stat link.
                sValue = oRow(i) & ""
                If sValue = "" Then
                    sb.Append("<td>&nbsp;</td>")
                ElseIf sName = sEnableColumn Then
                    ' A value of YES posts NO; any other value posts YES.
                    sb.Append("<td><a class=Hand onclick=""EnableRow(this, '" & IIf(sValue = "YES", "NO", "YES") & "')"">" & Server.HtmlEncode(sValue) & "</a></td>")
                ElseIf sName = sStatColumn Then
                    sb.Append("<td><a href='viewStatData.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & _
                        "&table=" & Server.UrlEncode(sTableName) & "&name=" & Server.UrlEncode(sValue) & "'>" & Server.HtmlEncode(sValue) & "</a></td>")
                Else
                    sb.Append("<td>" & Server.HtmlEncode(sValue) & "</td>")
                End If
            Next
            If sDeleteColumn <> "" Then
                ' The value is escaped for the JavaScript string, backslash first so that the
                ' added backslashes are not doubled again. It is then HTML-encoded for the
                ' attribute.
                sb.Append("<td align=center><img src='../images/del.gif' width=11 height=12 class=Hand onclick=""Delete('" & _
                    Server.HtmlEncode((oRow(sDeleteColumn) & "").Replace("\", "\\").Replace("'", "\'")) & "')""></td>")
            ElseIf bDeleteRow Then
                sb.Append("<td align=center><img src='../images/del.gif' width=11 height=12 class=Hand onclick=""DeleteRow(this)""></td>")
            End If
            sb.Append("</tr>" & vbCrLf)
            sClass = IIf(sClass = "", " class=Shade", "")
        Next
        sb.Append("</table>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The first row of the result, one line per column: name, value.
    ''' </summary>
    Public Function GetOneRowTable(ByVal sSql As String) As String
        Dim oTable As DataTable = New DbManager(Application).GetTable(sSql, sConnectionString, iConnectionType)
        Dim sb As New StringBuilder
        Dim sClass As String = ""
        Dim i As Integer

        ' No table or no rows gives an empty string; any row after the first is ignored.
        If oTable Is Nothing OrElse oTable.Rows.Count = 0 Then Return ""
        sb.Append("<table border=1 cellspacing=1>" & vbCrLf)
        For i = 0 To oTable.Columns.Count - 1
            ' &nbsp; follows every value so that an empty value still draws its cell.
            sb.Append("<tr" & sClass & "><th align=left>" & Server.HtmlEncode(oTable.Columns(i).ColumnName) & "</th><td>" & _
                Server.HtmlEncode(oTable.Rows(0)(i) & "") & "&nbsp;</td></tr>" & vbCrLf)
            sClass = IIf(sClass = "", " class=Shade", "")
        Next
        sb.Append("</table>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Primary key columns (value 1) of the Oracle table in sTableName (OWNER.TABLE).
    ''' </summary>
    Public Function GetTableKeyColumnsOra() As Hashtable
        Dim ht As New Hashtable
        Dim oConn As Object
        Dim oCmd As Object
        ' sTableName is matched against OWNER.TABLE_NAME, built with two CONCATs because Oracle's
        ' CONCAT takes only two arguments. Only constraint type P, the primary key, counts.
        Dim sSql As String = "SELECT c.COLUMN_NAME FROM ALL_CONSTRAINTS k INNER JOIN ALL_CONS_COLUMNS c" & _
            " ON c.OWNER = k.OWNER AND c.CONSTRAINT_NAME = k.CONSTRAINT_NAME" & _
            " WHERE k.CONSTRAINT_TYPE = 'P' AND CONCAT(CONCAT(k.OWNER, '.'), k.TABLE_NAME) = ?"
        ' Late-bound Object variables let the same calls below drive the ODBC classes for type 4
        ' and the OLE DB classes otherwise.
        If iConnectionType = 4 Then
            oConn = New Odbc.OdbcConnection(sConnectionString)
            oCmd = New Odbc.OdbcCommand(sSql, oConn)
        Else
            oConn = New OleDbConnection(sConnectionString)
            oCmd = New OleDbCommand(sSql, oConn)
        End If
        oCmd.Parameters.AddWithValue("@Table", sTableName)
        oConn.Open()
        Dim oDr As Object = oCmd.ExecuteReader()
        Do While oDr.Read()
            ' A column returned twice still gives a single key.
            ht(oDr.GetValue(0) & "") = 1
        Loop
        oDr.Close()
        oConn.Close()
        Return ht
    End Function

End Class
