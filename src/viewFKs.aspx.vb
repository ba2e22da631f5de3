' Builds HTML for a table's foreign keys. The page exposes it through two protected string fields
' and one public function. Page_Load restores the session, reads the table name and connection id
' from the query string, sets up the connection, then runs SetReferencedTables and after it
' SetReferencingTables. Each of those picks a catalog query by the sDbName kind (SQL..., MySql,
' ORA, DB2), or for JET an ADOX scan, and groups the result rows by constraint into small HTML
' tables. Both record this table's key columns in oUsedColumns, which GetColumnTable reads, so it
' returns an empty string unless it runs after both. A shared counter, iTableId, numbers the
' constraint blocks across both lists.
Imports System.Text
Imports System.Web

Public Class viewFKs
    Inherits DbAdminBase

    ''' <summary>
    ''' HTML for keys on other tables that point at this table, built by SetReferencingTables; stays
    ''' empty when none are found or the database kind has no query.
    ''' </summary>
    Protected sReferencingTables As String = ""
    ''' <summary>
    ''' HTML for the keys this table holds, one block per constraint, built by SetReferencedTables;
    ''' stays empty when none are found.
    ''' </summary>
    Protected sReferencedTables As String = ""

    ''' <summary>
    ''' Names of this table's columns that appear in any listed key, from both lists; only the keys
    ''' matter, each value is True. Hashtable keys compare case-sensitively here, so a name
    ''' differing only in case from the schema's column name will not match in GetColumnTable.
    ''' </summary>
    Private oUsedColumns As New Hashtable
    ''' <summary>
    ''' Shared by both list builders, so each constraint block gets a distinct number for its
    ''' dtTable and dtFK ids and its script calls; referenced blocks come first, e.g. two referenced
    ''' keys take 1 and 2 and the first referencing key takes 3.
    ''' </summary>
    Private iTableId As Integer = 0

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)

        sTableName = Request.QueryString("table")
        sConnectionId = Request.QueryString("connectionId")
        ' The query-string values are stored before SetConnection and UpdateConnectionStringDb
        ' run, and both run before the list builders, which build their queries from sDbName,
        ' sDatabaseName and sConnectionString.
        SetConnection()

        UpdateConnectionStringDb()

        ' Order matters: SetReferencedTables takes the lower iTableId numbers, and both must
        ' finish before GetColumnTable, which reads oUsedColumns.
        SetReferencedTables()
        SetReferencingTables()

    End Sub

    ' ==================================================================
    '  Description: Build html table of the key and foreign key columns
    ' ==================================================================
    Public Function GetColumnTable() As String
        Dim i As Integer
        Dim oRows As DataRowCollection
        Dim dbmgr As DbManager
        Dim sFieldName As String
        Dim sbBody As StringBuilder
        Dim blnIsKey As Boolean
        Dim sSQLString As String
        Dim iRow As Integer

        ' With no key columns collected, no column table is drawn, even if the table has primary
        ' key columns.
        If oUsedColumns.Count = 0 Then Return ""

        ' On Oracle a bare name is qualified with the schema in sDatabaseName, e.g. ORDERS becomes
        ' HR.ORDERS for HR; sTableName is a shared field, so once a list builder has done this the
        ' dot check skips it here.
        If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 Then
            If sDatabaseName <> "" Then
                sTableName = sDatabaseName & "." & sTableName
            End If
        End If
        dbmgr = New DbManager(Application)
        dbmgr.bKeyInfo = True
        sbBody = New StringBuilder

        sbBody.Append("<table border=1 cellspacing=1>" & vbCrLf)
        sbBody.Append("<tr><th>" & HttpUtility.HtmlEncode(sTableName) & "</th></tr>" & vbCrLf)

        ' The condition 0=1 returns no rows, only the column schema. Because bKeyInfo is set,
        ' each schema row carries IsKey. oRows then holds one row per column, not data rows.
        sSQLString = "select * from " & dbmgr.PadColumnName(sTableName, sDbName, True) & " where 0=1"
        oRows = dbmgr.GetDataRowCollection( _
                  sSQLString, _
                  sConnectionString, _
                  iConnectionType)

        ' iRow counts only emitted rows, so tdCol ids run 0, 1, 2 without gaps even when columns
        ' are skipped.
        iRow = 0
        ' Iterate through records in result set
        For i = 0 To oRows.Count - 1                 ' For each column
            sFieldName = oRows(i)("ColumnName") & ""       ' Get column name
            blnIsKey = oRows(i)("IsKey")                       'Find out if key column 

            ' A column is shown when the schema marks it as a key or either list builder recorded
            ' it.
            If blnIsKey OrElse oUsedColumns.ContainsKey(sFieldName) Then

                ' Oracle Web Site sends in scripts that add RowID Column to every table. Need to remove this 
                ' when a standard SQL statement causes problems: 
                If LCase(sFieldName) = "rowid" And UCase(sDbName) = "ORA" Then
                    ' Nothing
                Else
                    sbBody.Append("<tr><td nowrap id=""tdCol" & iRow.ToString & """>")
                    ' Only schema key columns get the key icon; columns shown just because a
                    ' foreign key uses them are plain text.
                    If blnIsKey Then
                        sbBody.Append("<img width=11 height=15 src='../images/ColumnKey.gif' border=0 title='Key Column'> ")
                    End If
                    sbBody.Append(HttpUtility.HtmlEncode(sFieldName) & "</td></tr>" & vbCrLf)
                    iRow += 1
                End If
            End If
        Next

        sbBody.Append("</table>")
        Return sbBody.ToString()

    End Function


    ' ------------------------------------------------
    Private Function GetAccessReferencedTable( _
                                        ByVal sTableName As String) As DataTable
        ' No schema information available  - just fake it 
        Dim oCat As Object
        Dim oConn As Object
        Dim oTable As Object
        Dim oKey As Object
        Dim oColumn As Object
        Dim oRow As DataRow

        ' The four columns have uppercase names, yet SetReferencedTables reads them in lowercase;
        ' DataTable lookup by name falls back to a case-insensitive match, so both spellings find
        ' them. No status column is added; status is read only for SQL, ORA and DB2.
        Dim dt As New DataTable

        dt.Columns.Add(New DataColumn("CONSTRAINT_NAME", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("COLUMN_NAME", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("REF_TABLE_NAME", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("REF_COLUMN_NAME", Type.GetType("System.String")))

        ' Opens its own ADODB connection with sConnectionString and hands it to an ADOX catalog,
        ' whose Tables, Keys and Columns collections take the place of the catalog queries used
        ' for other databases.
        oConn = CreateObject("ADODB.Connection")
        oConn.Open(sConnectionString)

        oCat = CreateObject("ADOX.Catalog")
        oCat.ActiveConnection = oConn

        For Each oTable In oCat.Tables
            ' Names are compared trimmed and lowercased, so "Orders " matches "orders".
            If Trim(LCase(oTable.Name)) = Trim(LCase(sTableName)) Then
                For Each oKey In oTable.Keys
                    ' Only keys of type 2 are taken; each of their columns becomes one row, with
                    ' the related table from the key and the related column from the column.
                    If oKey.Type = 2 Then
                        For Each oColumn In oKey.Columns
                            oRow = dt.NewRow
                            oRow("CONSTRAINT_NAME") = oKey.Name
                            oRow("COLUMN_NAME") = oColumn.Name
                            oRow("REF_TABLE_NAME") = oKey.RelatedTable
                            oRow("REF_COLUMN_NAME") = oColumn.RelatedColumn
                            dt.Rows.Add(oRow)
                        Next
                    End If
                Next
            End If
        Next

        oConn.Close()

        Return dt

    End Function

    ' ==================================================================
    '  Description: get referenced tbl
    ' ==================================================================
    Private Sub SetReferencedTables()

        Dim i As Integer
        Dim blnUsed As Boolean
        Dim dtTemp As DataTable
        Dim dbmgr As DbManager
        Dim sbBody As StringBuilder
        Dim sOldConstraint As String
        Dim sSQLString As String
        Dim sUser As String
        Dim sConstraintName, sColumnName, sRefColumnName, sRefTableName As String

        ' First of the three places that qualify the Oracle name; since this runs first it is
        ' where the change normally happens, and the ORA branch below then takes its owner.table
        ' filter.
        If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 Then
            If sDatabaseName <> "" Then
                sTableName = sDatabaseName & "." & sTableName
            End If
        End If

        dbmgr = New DbManager(Application)

        sbBody = New StringBuilder
        sOldConstraint = ""
        sSQLString = ""

        ' Any sDbName starting with SQL uses the SQL Server system tables; SQL2000 builds the
        ' owner prefix with user_name(uid), other versions with schema_name(uid).
        If Left(sDbName, 3) = "SQL" Then
            sUser = IIf(sDbName = "SQL2000", "user_name", "schema_name")

            ' o1 is the table holding the key, o2 the table it points at, c1 and c2 the paired
            ' columns and s the constraint object; ref_table_name is owner.name of o2 and
            ' constraint_disabled comes from ObjectProperty.
            sSQLString = "select s.name as constraint_name, " & _
                         "ObjectProperty(s.id, 'CnstIsDisabled') as constraint_disabled, " & _
                         sUser & "(o2.uid) + '.' + o2.name as ref_table_name, " & _
                         " c1.name as column_name, c2.name as ref_column_name" & _
                         " from sysforeignkeys fk" & _
                         " inner join sysobjects o1 on fk.fkeyid = o1.id " & _
                         " inner join sysobjects o2 on fk.rkeyid = o2.id " & _
                         " inner join syscolumns c1 on c1.id = o1.id" & _
                         " and c1.colid = fk.fkey " & _
                         " inner join syscolumns c2 on c2.id = o2.id" & _
                         " and c2.colid = fk.rkey " & _
                         " inner join sysobjects s on fk.constid = s.id"

            ' A bare name matches a table of that name under any owner; a dotted name must equal
            ' owner.name exactly, e.g. dbo.Orders.
            If sTableName.IndexOf(".") = -1 Then
                sSQLString &= " where o1.name = '" & dbmgr.PadQuotes(sTableName) & "'"
            Else
                sSQLString &= " where " & sUser & "(o1.uid) + '.' + o1.name = '" & dbmgr.PadQuotes(sTableName) & "'"
            End If
            ' Orders by the third select column, ref_table_name, then by key, so each key's rows
            ' stay together.
            sSQLString &= " order by 3, 1, fk.keyno"

        ElseIf sDbName = "MySql" Then
            ' Rows are limited to the schema in sDatabaseName and to FOREIGN KEY constraints of
            ' this table; ordering by referenced table, constraint and ordinal keeps each key's
            ' columns together and in key order.
            sSQLString = "select u.CONSTRAINT_NAME, u.COLUMN_NAME, u.REFERENCED_TABLE_NAME as ref_table_name, " & _
                                " u.REFERENCED_COLUMN_NAME as ref_column_name" & _
                            " from INFORMATION_SCHEMA.KEY_COLUMN_USAGE u" & _
                            " inner join information_schema.table_constraints c" & _
                            " on c.CONSTRAINT_SCHEMA = u.CONSTRAINT_SCHEMA" & _
                            " and c.CONSTRAINT_NAME = u.CONSTRAINT_NAME" & _
                            " where u.CONSTRAINT_SCHEMA = '" & dbmgr.PadQuotes(sDatabaseName) & "' " & _
                            " and u.TABLE_NAME = '" & dbmgr.PadQuotes(sTableName) & "'" & _
                            " and CONSTRAINT_TYPE = 'FOREIGN KEY'" & _
                            " order by u.REFERENCED_TABLE_NAME, u.CONSTRAINT_NAME, u.ORDINAL_POSITION"
        ElseIf sDbName = "ORA" Then
            ' a is the foreign key, b its columns, c the key it points to and d that key's
            ' columns; b and d are paired by POSITION so each local column lines up with the
            ' column it references.
            sSQLString = "select a.constraint_name, a.status, b.column_name, " & _
                                    " c.table_name as ref_table_name," & _
                                    " d.column_name as ref_column_name" & _
                                    " from all_constraints a" & _
                                    " inner join all_cons_columns b" & _
                                    " on a.constraint_name = b.constraint_name and a.owner = b.owner" & _
                                    " inner join all_constraints c" & _
                                    " on a.r_constraint_name = c.constraint_name and a.r_owner = c.owner" & _
                                    " inner join all_cons_columns d" & _
                                    " on c.constraint_name = d.constraint_name and c.owner = d.owner" & _
                                    " and b.POSITION = d.POSITION" & _
                                    " where a.r_constraint_name is not null  "
            ' A dotted name is matched as owner.table; a bare name takes its owner from
            ' sDatabaseName.
            If sTableName.IndexOf(".") <> -1 Then
                sSQLString &= " and b.owner || '.' || b.table_name = '" & dbmgr.PadQuotes(sTableName) & "'"
            Else
                sSQLString &= " and b.owner = '" & dbmgr.PadQuotes(sDatabaseName) & "' and b.table_name='" & dbmgr.PadQuotes(sTableName) & "'"

            End If
            sSQLString &= " order by a.constraint_name, b.position"

        ElseIf sDbName = "DB2" Then
            ' c holds each reference, t supplies ENFORCED, f lists the key's own columns and p the
            ' columns of the referenced key, paired by COLSEQ; ref_table_name is the referenced
            ' table's schema.name.
            sSQLString = "select c.CONSTNAME as constraint_name, t.ENFORCED, f.COLNAME as column_name,  " & _
            " p.COLNAME AS ref_column_name, " & _
            "c.REFTABSCHEMA || '.' || c.REFTABNAME as ref_table_name" & _
            " from SYSCAT.REFERENCES c    " & _
            " INNER JOIN SYSCAT.TABCONST t ON t.CONSTNAME= c.CONSTNAME" & _
            " and t.TABSCHEMA = c.TABSCHEMA and t.TABNAME = c.TABNAME    " & _
            " INNER JOIN SYSCAT.KEYCOLUSE f ON f.CONSTNAME = c.CONSTNAME    " & _
            " INNER JOIN SYSCAT.KEYCOLUSE p ON p.CONSTNAME = c.REFKEYNAME" & _
            " and f.COLSEQ = p.COLSEQ"
            ' A dotted name is matched as schema.table; a bare name matches TABNAME in any schema.
            If sTableName.IndexOf(".") <> -1 Then
                sSQLString &= " WHERE c.TABSCHEMA || '.' || c.TABNAME  = '" & dbmgr.PadQuotes(sTableName) & "'"
            Else
                sSQLString &= " WHERE c.TABNAME = '" & dbmgr.PadQuotes(sTableName) & "'"
            End If
            sSQLString &= " ORDER BY c.CONSTNAME, f.COLSEQ"
        End If

        ' JET has no catalog query, so its rows come from the ADOX scan; any other kind with no
        ' query above leaves sSQLString empty and the method returns with sReferencedTables empty.
        If sDbName = "JET" Then
            dtTemp = GetAccessReferencedTable(sTableName)
        Else
            If sSQLString = "" Then
                Return
            End If

            dtTemp = dbmgr.GetTable(sSQLString, sConnectionString, iConnectionType)
        End If

        ' With no rows there is no heading, sReferencedTables stays empty and nothing is added to
        ' oUsedColumns.
        If dtTemp.Rows.Count = 0 Then Exit Sub

        sbBody.Append("<div>Referenced Tables</div>")
        blnUsed = False

        ' Rows arrive sorted so a key's columns are consecutive; a change of constraint_name from
        ' the previous row starts a new block. E.g. rows FK_A, FK_A, FK_B give a two-row block for
        ' FK_A and a one-row block for FK_B.
        For i = 0 To dtTemp.Rows.Count - 1

            sConstraintName = dtTemp.Rows(i)("constraint_name")
            Dim blnIsDisabled As Boolean = False
            If Left(sDbName, 3) = "SQL" Then
                ' Read on every row though only a block's first row uses it; appending an empty
                ' string turns the value into a string before comparing, and MySql and JET leave
                ' it False.
                blnIsDisabled = dtTemp.Rows(i)("constraint_disabled") & "" = "1"
            ElseIf sDbName = "ORA" Then
                blnIsDisabled = dtTemp.Rows(i)("status") & "" <> "ENABLED"
            ElseIf sDbName = "DB2" Then
                blnIsDisabled = dtTemp.Rows(i)("ENFORCED") & "" <> "Y"
            End If

            sRefTableName = dtTemp.Rows(i)("ref_table_name")
            sColumnName = dtTemp.Rows(i)("column_name")
            sRefColumnName = dtTemp.Rows(i)("ref_column_name")

            If sConstraintName <> sOldConstraint Then

                ' Closes the previous block's outer table before the next one opens.
                If blnUsed Then
                    sbBody.Append("</table>" & vbCrLf)
                    blnUsed = False
                End If

                sbBody.Append("<table border=1 cellspacing=1 style='margin-bottom:4px;'>" & vbCrLf)
                sbBody.Append("<tr><th><table border=0 cellspacing=0>" & vbCrLf)

                iTableId += 1
                ' The referenced table's name becomes a link calling ViewTableRef with this
                ' block's number, and the cell id dtTable{n} carries the same number.
                sbBody.Append("<tr><th id='dtTable" & iTableId.ToString & "' width='99%'><a href='JavaScript: ViewTableRef(" & iTableId & ")'>" & HttpUtility.HtmlEncode(sRefTableName) & "</a></th>" & vbCrLf)
                sbBody.Append("<th align='right' nowrap>")
                ' MySql and JET blocks get no enable/disable icon; otherwise a disabled key shows
                ' stop.gif wired to EnableFK and an enabled one go.gif wired to DisableFK, with
                ' false marking the referenced list.
                If sDbName <> "MySql" AndAlso sDbName <> "JET" Then
                    sbBody.Append("<img src='../images/" & IIf(blnIsDisabled, "stop", "go") & ".gif'" & " title='" & IIf(blnIsDisabled, "Enable", "Disable") & "'" & " width=16 height=16 onclick='" & IIf(blnIsDisabled, "Enable", "Disable") & "FK(" & iTableId & ",false)' style='cursor:pointer'>&nbsp;")
                End If
                sbBody.Append("<img src='../images/del.gif' width=11 height=12 onclick='DeleteFK(" & iTableId & ",false)' style='cursor:pointer' title='Delete'>")
                sbBody.Append("</th></tr>")

                ' The constraint name sits in span dtFK{n}, matching the number passed by the
                ' icons.
                sbBody.Append("<tr><th colspan=2><span class='FK' id='dtFK" & iTableId.ToString & "'>" & HttpUtility.HtmlEncode(sConstraintName) & "</span></th></tr>" & vbCrLf)
                sbBody.Append("</table></th></tr>" & vbCrLf)

                blnUsed = True
                sOldConstraint = sConstraintName

            End If
            ' Shows the referenced column and carries the local column in hidden field hdnFK{i}; i
            ' is the row index over the whole result, not within the block, so names run hdnFK0,
            ' hdnFK1, ... across all keys.
            sbBody.Append("<tr><td id='tdFKCol" & i.ToString & "' nowrap>" & HttpUtility.HtmlEncode(sRefColumnName) & vbCrLf)
            sbBody.Append("<input type=hidden name=hdnFK" & CStr(i) & " value=""" & HttpUtility.HtmlEncode(sColumnName) & """>" & "</td></tr>" & vbCrLf)

            ' The local column is recorded so GetColumnTable lists it; ContainsKey avoids the
            ' duplicate-key exception Hashtable.Add raises when a column sits in more than one
            ' key.
            If Not oUsedColumns.ContainsKey(sColumnName) Then
                oUsedColumns.Add(sColumnName, True)
            End If
        Next

        ' Closes the last block, which the loop leaves open.
        If blnUsed Then
            sbBody.Append("</table>" & vbCrLf)
        End If

        dtTemp.Dispose()

        sReferencedTables = sbBody.ToString

    End Sub

    ' ------------------------------------------------
    Private Function GetAccessReferencingTable( _
                                        ByVal sTableName As String) As DataTable
        ' No schema information available  - just fake it 
        Dim oCat As Object
        Dim oConn As Object
        Dim oTable As Object
        Dim oKey As Object
        Dim oColumn As Object
        Dim oRow As DataRow
        ' Same four columns as the referenced scan, filled from the other side of each key.
        Dim dt As New DataTable

        dt.Columns.Add(New DataColumn("CONSTRAINT_NAME", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("COLUMN_NAME", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("REF_TABLE_NAME", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("REF_COLUMN_NAME", Type.GetType("System.String")))

        oConn = CreateObject("ADODB.Connection")
        oConn.Open(sConnectionString)

        oCat = CreateObject("ADOX.Catalog")
        oCat.ActiveConnection = oConn

        ' Every table's keys are checked, since a key pointing here can live on any table; a type
        ' 2 key is kept when its RelatedTable matches sTableName trimmed and lowercased.
        For Each oTable In oCat.Tables
            For Each oKey In oTable.Keys
                If oKey.Type = 2 Then
                    If Trim(LCase(oKey.RelatedTable)) = Trim(LCase(sTableName)) Then
                        For Each oColumn In oKey.Columns
                            oRow = dt.NewRow
                            oRow("CONSTRAINT_NAME") = oKey.Name
                            ' COLUMN_NAME is the column on the other table and REF_TABLE_NAME is
                            ' that table's name, while REF_COLUMN_NAME is the column here it
                            ' points to, the value SetReferencingTables records in oUsedColumns.
                            oRow("COLUMN_NAME") = oColumn.Name
                            oRow("REF_TABLE_NAME") = oTable.Name
                            oRow("REF_COLUMN_NAME") = oColumn.RelatedColumn

                            dt.Rows.Add(oRow)
                        Next
                    End If
                End If
            Next
        Next
        oConn.Close()
        Return dt

    End Function

    ' ==================================================================
    '  Description: get referencing tbls
    ' ==================================================================
    Private Sub SetReferencingTables()

        Dim i As Integer
        Dim blnUsed As Boolean
        Dim dt As DataTable
        Dim dbmgr As DbManager
        Dim sbBody As StringBuilder
        Dim sOldConstraint As String
        Dim sSQLString As String
        Dim sUser As String
        Dim sConstraintName, sColumnName, sRefColumnName, sRefTableName As String

        ' After SetReferencedTables has run, the Oracle name normally already has a dot, so this
        ' is skipped.
        If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 Then
            If sDatabaseName <> "" Then
                sTableName = sDatabaseName & "." & sTableName
            End If
        End If

        dbmgr = New DbManager(Application)

        sbBody = New StringBuilder
        sOldConstraint = ""
        sSQLString = ""

        If Left(sDbName, 3) = "SQL" Then
            sUser = IIf(sDbName = "SQL2000", "user_name", "schema_name")

            ' Same joins as the referenced query, but ref_table_name is owner.name of o1, the
            ' table holding the key, and the filter below is on o2, this table.
            sSQLString = "select s.name as constraint_name, " & _
                          "ObjectProperty(s.id, 'CnstIsDisabled') as constraint_disabled, " & _
                          sUser & "(o1.uid) + '.' + o1.name as ref_table_name, " & _
                          " c1.name as column_name, c2.name as ref_column_name" & _
                          " from sysforeignkeys fk" & _
                          " inner join sysobjects o1 on fk.fkeyid = o1.id " & _
                          " inner join sysobjects o2 on fk.rkeyid = o2.id " & _
                          " inner join syscolumns c1 on c1.id = o1.id" & _
                          " and c1.colid = fk.fkey " & _
                          " inner join syscolumns c2 on c2.id = o2.id" & _
                          " and c2.colid = fk.rkey " & _
                          " inner join sysobjects s on fk.constid = s.id"
            If sTableName.IndexOf(".") = -1 Then
                sSQLString += " where o2.name = '" & dbmgr.PadQuotes(sTableName) & "'"
            Else
                sSQLString += " where " & sUser & "(o2.uid) + '.' + o2.name = '" & dbmgr.PadQuotes(sTableName) & "'"
            End If
            sSQLString += " order by 3, 1, fk.keyno"
        ElseIf sDbName = "MySql" Then
            ' The filter is on REFERENCED_TABLE_NAME, ref_table_name is the referencing table's
            ' TABLE_NAME, and ordering by it first groups keys by the table they live on.
            sSQLString = "select u.CONSTRAINT_NAME, u.COLUMN_NAME, u.TABLE_NAME as ref_table_name, " & _
                            " u.REFERENCED_COLUMN_NAME as ref_column_name from INFORMATION_SCHEMA.KEY_COLUMN_USAGE u" & _
                         " inner join information_schema.table_constraints c" & _
                         " on c.CONSTRAINT_SCHEMA = u.CONSTRAINT_SCHEMA" & _
                         " and c.CONSTRAINT_NAME = u.CONSTRAINT_NAME" & _
                         " where u.CONSTRAINT_SCHEMA = '" & dbmgr.PadQuotes(sDatabaseName) & "' " & _
                         " and u.REFERENCED_TABLE_NAME = '" & dbmgr.PadQuotes(sTableName) & "'" & _
                         " and CONSTRAINT_TYPE = 'FOREIGN KEY'" & _
                         " order by u.TABLE_NAME, u.CONSTRAINT_NAME, u.ORDINAL_POSITION"
        ElseIf sDbName = "ORA" Then
            ' ref_table_name is b.table_name, the table that owns the foreign key.
            sSQLString = "select a.constraint_name, a.status, b.column_name, " & _
                         " b.table_name as ref_table_name, d.column_name as ref_column_name" & _
                         " from all_constraints a" & _
                         " inner join all_cons_columns b" & _
                         " on a.constraint_name = b.constraint_name and a.owner = b.owner" & _
                         " inner join all_constraints c" & _
                         " on a.r_constraint_name = c.constraint_name and a.r_owner = c.owner" & _
                         " inner join all_cons_columns d" & _
                         " on c.constraint_name = d.constraint_name and c.owner = d.owner" & _
                         " and b.POSITION = d.POSITION" & _
                                    " where a.r_constraint_name is not null  "
            ' The table is matched on c, the referenced constraint, so these rows are keys on
            ' other tables, of any owner, that point at this one.
            If sTableName.IndexOf(".") <> -1 Then
                sSQLString &= " and c.owner || '.' || c.table_name = '" & dbmgr.PadQuotes(sTableName) & "'"
            Else
                sSQLString &= " and c.owner = '" & dbmgr.PadQuotes(sDatabaseName) & "' and c.table_name='" & dbmgr.PadQuotes(sTableName) & "'"

            End If
            sSQLString &= " order by a.constraint_name, b.position"

        ElseIf sDbName = "DB2" Then
            ' ref_table_name is the key's own table here, and the filter below is on the
            ' referenced table's columns.
            sSQLString = "select c.CONSTNAME as constraint_name, t.ENFORCED, f.COLNAME as column_name,  " & _
            " p.COLNAME AS ref_column_name, c.TABSCHEMA || '.' || c.TABNAME as ref_table_name" & _
            " from SYSCAT.REFERENCES c    " & _
            " INNER JOIN SYSCAT.TABCONST t ON t.CONSTNAME= c.CONSTNAME" & _
            " and t.TABSCHEMA = c.TABSCHEMA and t.TABNAME = c.TABNAME    " & _
            " INNER JOIN SYSCAT.KEYCOLUSE f ON f.CONSTNAME = c.CONSTNAME    " & _
            " INNER JOIN SYSCAT.KEYCOLUSE p ON p.CONSTNAME = c.REFKEYNAME" & _
            " and f.COLSEQ = p.COLSEQ"
            ' A dotted name is matched as REFTABSCHEMA.REFTABNAME; a bare name matches REFTABNAME
            ' in any schema.
            If sTableName.IndexOf(".") <> -1 Then
                sSQLString &= " WHERE c.REFTABSCHEMA || '.' || c.REFTABNAME = '" & dbmgr.PadQuotes(sTableName) & "'"
            Else
                sSQLString &= " WHERE c.REFTABNAME = '" & dbmgr.PadQuotes(sTableName) & "'"
            End If
            sSQLString &= " ORDER BY c.CONSTNAME, f.COLSEQ"
        End If

        ' JET uses the ADOX scan; any other kind without a query above returns with
        ' sReferencingTables empty.
        If sDbName = "JET" Then
            dt = GetAccessReferencingTable(sTableName)
        Else
            If sSQLString = "" Then
                Return
            End If
            dt = dbmgr.GetTable(sSQLString, sConnectionString, iConnectionType)
        End If

        ' With no rows there is no heading and nothing is added to oUsedColumns.
        If dt.Rows.Count = 0 Then Exit Sub

        sbBody.Append("<div>Referencing Tables</div>")
        blnUsed = False

        For i = 0 To dt.Rows.Count - 1

            sConstraintName = dt.Rows(i)("constraint_name")
            Dim blnIsDisabled As Boolean = False
            If Left(sDbName, 3) = "SQL" Then
                blnIsDisabled = dt.Rows(i)("constraint_disabled") & "" = "1"
            ElseIf sDbName = "ORA" Then
                blnIsDisabled = dt.Rows(i)("status") & "" <> "ENABLED"
            ElseIf sDbName = "DB2" Then
                blnIsDisabled = dt.Rows(i)("ENFORCED") & "" <> "Y"
            End If

            sRefTableName = dt.Rows(i)("ref_table_name")
            sColumnName = dt.Rows(i)("column_name")
            sRefColumnName = dt.Rows(i)("ref_column_name")

            ' Same grouping as the referenced list: a change of constraint_name from the previous
            ' row starts a new block.
            If sConstraintName <> sOldConstraint Then

                If blnUsed = True Then
                    sbBody.Append("</table>" & vbCrLf)
                    blnUsed = False
                End If

                sbBody.Append("<table border=1 cellspacing=1 style='margin-bottom:4px;'>" & vbCrLf)
                sbBody.Append("<tr><th><table border=0 cellspacing=0>" & vbCrLf)

                iTableId += 1
                ' Links the referencing table's name; iTableId continues from the referenced list,
                ' so ids never collide with it.
                sbBody.Append("<tr><th id='dtTable" & iTableId.ToString & "' width='99%'><a href='JavaScript: ViewTableRef(" & iTableId & ")'>" & HttpUtility.HtmlEncode(sRefTableName) & "</a></th>" & vbCrLf)

                sbBody.Append("<th align='right' nowrap>")
                If sDbName <> "MySql" AndAlso sDbName <> "JET" Then
                    ' Same stop/go choice as the referenced list, but the true argument marks the
                    ' referencing list.
                    sbBody.Append("<img src='../images/" & IIf(blnIsDisabled, "stop", "go") & ".gif'" & " title='" & IIf(blnIsDisabled, "Enable", "Disable") & "'" & " width=16 height=16 onclick='" & IIf(blnIsDisabled, "Enable", "Disable") & "FK(" & iTableId & ",true)' style='cursor:pointer'>&nbsp;")
                End If

                sbBody.Append("<img src='../images/del.gif' width=11 height=12 onclick='DeleteFK(" & iTableId & ",true)' style='cursor:pointer' title='Delete'></th></tr>")

                sbBody.Append("<tr><th colspan=2><span class='FK' id='dtFK" & iTableId.ToString & "'>" & HttpUtility.HtmlEncode(sConstraintName) & "</span></th></tr>" & vbCrLf)
                sbBody.Append("</table></th></tr>" & vbCrLf)

                blnUsed = True
                sOldConstraint = sConstraintName

            End If
            ' Visible text is the other table's column and hidden hdnRef{i} holds this table's
            ' column it points at, the reverse of the referenced list.
            sbBody.Append("<tr><td id='tdRefCol" & i.ToString & "' nowrap>" & HttpUtility.HtmlEncode(sColumnName) & vbCrLf)
            sbBody.Append("<input type=hidden name=hdnRef" & CStr(i) & " value=""" & HttpUtility.HtmlEncode(sRefColumnName) & """>" & "</td></tr>" & vbCrLf)

            ' This table's column is recorded, not the other table's, so GetColumnTable shows the
            ' columns other tables point to.
            If Not oUsedColumns.ContainsKey(sRefColumnName) Then
                oUsedColumns.Add(sRefColumnName, True)
            End If
        Next

        If blnUsed Then
            sbBody.Append("</table>" & vbCrLf)
        End If

        dt.Dispose()

        sReferencingTables = sbBody.ToString

    End Sub

End Class
