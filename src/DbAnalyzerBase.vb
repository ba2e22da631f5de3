''' <summary>
''' Builds an HTML table of row counts per table and, where the database allows, data and index
''' space in KB for the current connection. GetTable picks a collector by sDbName. Each collector
''' reads the table list from a catalog or a system procedure and filters it by the inherited
''' sSchemaName and sTableName fields. It then delivers rows with the columns Name, Rows,
''' Data_length and Index_length; the Jet collector delivers only Name and Rows. Every collector
''' passes a DataView to ShowTable, which sorts, renders and totals it by those column names, so
''' each collector has to produce them.
''' </summary>
Public Class DbAnalyzerBase
    Inherits DbAdminBase

    ''' <summary>
    ''' Picks the collector from sDbName. An empty or blank connection id writes nothing, and so
    ''' does a sDbName that matches no branch. Any value whose first three letters are SQL goes to
    ''' the SQL Server collector, while the other types need an exact match.
    ''' </summary>
    Sub GetTable()
            
        If Trim(sConnectionId) = "" Then
            ' --- Die Verbindung muss immer zuter angelegt werden ----
        ElseIf Left(sDbName, 3) = "SQL" Then
            GetTableSpace_MsSql()
        ElseIf sDbName = "MySql" Then
            GetTableSpace_MySql()
        ElseIf sDbName = "SYB" Then
            GetTableSpace_Sybase()
        ElseIf sDbName = "JET" Then
            GetTableSpace_Jet()
        ElseIf sDbName = "DB2" Then
            GetTableSpace_DB2()
        ElseIf sDbName = "ORA" Then
            GetTableSpace_Ora()
        End If

    End Sub

    ''' <summary>
    ''' Writes oDataView as an HTML table. When sTableName is empty, it renders the sortable list of
    ''' all tables, with linked names and a totals row. When sTableName is set, only the row whose
    ''' Name equals it is shown, with no links, sorting or totals. bShowSpace False drops both space
    ''' columns, which the Jet collector needs because its table has neither.
    ''' </summary>
    Protected Overridable Sub ShowTable(ByRef oDataView As DataView, Optional ByVal bShowSpace As Boolean = True)


        Response.Write("<table id='tblSpace' border=0 cellspacing=1>")
        Response.Write("<tr>")
        If sTableName = "" Then
            ' Default order is by row count, largest first. Only Name sorts ascending; any other
            ' sort value gets " DESC" appended. For example, sort=Index_length becomes
            ' "Index_length DESC", so the value must name a column of the view.
            Dim sSort As String = "Rows"
            If Not Request.QueryString("sort") = "" Then
                sSort = Request.QueryString("sort")
            End If
            If sSort = "Name" Then
                oDataView.Sort = sSort
            Else
                oDataView.Sort = sSort & " DESC"
            End If

            ' Each header links back to this page with the same connection and a new sort key, and
            ' GetSortIcon receives both the column and the active key.
            Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&sort=Name'>Table Name</a> " & GetSortIcon("Name", sSort) & " </th>")

            Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&sort=Rows'>Rows</a> " & GetSortIcon("Rows", sSort) & "</th>")
            If bShowSpace Then
                Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&sort=Data_length'>Data Space Used KB</a> " & GetSortIcon("Data_length", sSort) & "</th>")
                Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&sort=Index_length'>Index Space Used KB</a> " & GetSortIcon("Index_length", sSort) & "</th>")
            End If
        Else
            Response.Write("<th>Table Name </th>")
            Response.Write("<th>Rows</a> </th>")
            If bShowSpace Then
                Response.Write("<th>Data Space Used KB </th>")
                Response.Write("<th>Index Space Used KB </th>")
            End If
        End If

        Response.Write("</tr>" & vbCrLf)

        Dim i As Long
        Dim sTable As String
        Dim lIndex As Long
        Dim lData As Long
        Dim sClass As String = ""
        ' Totals count only rendered rows. For MySql they add the values after division to KB, not
        ' the raw bytes.
        Dim lRowsSum As Long = 0
        Dim lDataSum As Long = 0
        Dim lIndexSum As Long = 0
        Dim bIsView As Boolean

        For i = 0 To oDataView.Count - 1

            sTable = oDataView.Item(i).Item("Name")

            ' --- Bei MySql werden abgeleitete Tables nicht aufbereitet ---
            bIsView = sDbName = "MySql" AndAlso IsDBNull(oDataView.Item(i).Item("Data_length"))

            ' The MySql collector does no filtering of its own, so this test alone limits its
            ' output to sTableName and drops its views.
            If (sTableName = "" OrElse sTableName = sTable) AndAlso Not bIsView Then
                Response.Write("<tr " & sClass & ">")

                If sTableName = "" Then
                    ' The name is URL-encoded inside the viewTable.aspx link and HTML-encoded for
                    ' display, so names with spaces, & or quotes survive both contexts.
                    Response.Write("<td><a href='viewTable.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTable) & "'>" & Server.HtmlEncode(sTable) & "</a></td>")
                Else
                    Response.Write("<td>" & Server.HtmlEncode(sTable) & "</td>")
                End If
                ' FormatNumber with zero digits adds thousands separators by server culture; for
                ' example, 12345 prints as 12,345 under English settings.
                Response.Write("<td align=right>" & FormatNumber(oDataView.Item(i).Item("Rows"), 0) & "</td>")
                lRowsSum = lRowsSum + oDataView.Item(i).Item("Rows")

                If bShowSpace Then
                    lData = oDataView.Item(i).Item("Data_length")
                    lIndex = oDataView.Item(i).Item("Index_length")
                    ' MySQL's table status reports bytes, while the other collectors already
                    ' deliver KB. CInt rounds half to even: 1536 bytes gives 1.5 and becomes 2,
                    ' and 2560 gives 2.5 and also becomes 2.
                    If sDbName = "MySql" Then
                        lData = CInt(lData / 1024)
                        lIndex = CInt(lIndex / 1024)
                    End If
                    Response.Write("<td align=right>" & FormatNumber(lData, 0) & "</td>")
                    Response.Write("<td align=right>" & FormatNumber(lIndex, 0) & "</td>")
                    lDataSum = lDataSum + lData
                    lIndexSum = lIndexSum + lIndex
                End If

                Response.Write("</tr>" & vbCrLf)
                ' The stripe toggles only for rows actually written, so skipped views or
                ' non-matching tables do not break the alternation.
                If sClass = "" Then
                    sClass = " class=Shade"
                Else
                    sClass = ""
                End If
            End If
        Next

        ' The totals row appears only in the full list, with an empty first cell under Table Name.
        If sTableName = "" Then
            Response.Write("<tr>")
            Response.Write("<td></td>")
            Response.Write("<td class=Sum>" & FormatNumber(lRowsSum, 0) & "</td>")
            If bShowSpace Then
                Response.Write("<td class=Sum>" & FormatNumber(lDataSum, 0) & "</td>")
                Response.Write("<td class=Sum>" & FormatNumber(lIndexSum, 0) & "</td>")
            End If
            Response.Write("</tr>" & vbCrLf)
        End If

        Response.Write("</table>")

    End Sub

    ''' <summary>
    ''' SHOW TABLE STATUS already returns Name, Rows, Data_length and Index_length under the names
    ''' ShowTable reads, so the result is passed through unchanged.
    ''' </summary>
    Private Sub GetTableSpace_MySql()

        Dim oManager As New DbManager(Application)
        Dim oDataTable As DataTable
        oDataTable = oManager.GetTable("show table status;", sConnectionString, iConnectionType)

        Dim oDataView As New DataView(oDataTable)
        ShowTable(oDataView)

    End Sub

    Private Sub GetTableSpace_Ora()

        ' A non-empty db query value replaces the inherited schema filter before the WHERE clause
        ' is built.
        If Request.QueryString("db") <> "" Then
            sSchemaName = Request.QueryString("db")
        End If

        Dim oManager As New DbManager(Application)
        Dim oDataTable As DataTable

        Dim sSql As String
        ' Returns one row per table visible in ALL_TABLES, named OWNER.TABLE_NAME. Both joins
        ' match only where the owner is the connected user, because user_extents and user_indexes
        ' cover that user's segments. Tables of other owners therefore show 0 for both sizes
        ' through coalesce. Sizes are summed bytes divided by 1024. Rows is the NUM_ROWS
        ' statistic, or 0 when it has never been gathered.
        sSql = "select CONCAT(CONCAT(t.OWNER,'.'), t.TABLE_NAME) AS Name, " & _
                        "coalesce(t.NUM_ROWS,0) AS ""Rows"", " & _
                        "coalesce(bytes,0)/1024 Data_length, coalesce(i.Index_length,0) AS Index_length " & _
                        "from ALL_TABLES t" & _
                        vbTab & "left join ( SELECT segment_name, sum(bytes) bytes from user_extents where SEGMENT_TYPE = 'TABLE' group by segment_name ) e" & _
                        " ON e.segment_name = t.TABLE_NAME and t.OWNER = USER" & _
                        vbTab & "left join ( SELECT i.TABLE_NAME, sum(bytes/1024) Index_length  " & _
                        " from user_extents e inner join user_indexes i ON i.INDEX_NAME = e.segment_name " & _
                        "where e.SEGMENT_TYPE = 'INDEX' group by i.TABLE_NAME ) i ON i.TABLE_NAME = t.TABLE_NAME and t.OWNER = USER"


        ' bWhere records that a WHERE clause was started, so the owner test is joined with AND
        ' after a table filter and starts its own WHERE otherwise.
        Dim bWhere As Boolean = False
        If sTableName <> "" Then
            ' The list links each table by its OWNER.TABLE_NAME.
            sSql += " where CONCAT(CONCAT(t.OWNER,'.'), t.TABLE_NAME) = '" & Replace(sTableName, "'", "''") & "'"
            bWhere = True
        End If
        If sSchemaName <> "" Then
            If bWhere Then
                sSql += " and "
            Else
                sSql += " where "
            End If
            sSql += " t.OWNER = '" & Replace(sSchemaName, "'", "''") & "'"
        End If

        oDataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)

        Dim oDataView As New DataView(oDataTable)
        ShowTable(oDataView)

    End Sub

    ''' <summary>
    ''' Lists user tables from SYSCAT.TABLES and then asks SYSPROC.ADMIN_GET_TAB_INFO for each
    ''' table's physical data and index size, one query per table.
    ''' </summary>
    Private Sub GetTableSpace_DB2()
        Dim oManager As New DbManager(Application)


        ' --- Zunächst die Tables einlesen ------
        Dim oTables As DataTable

        ' Schemas starting with SYS are skipped, and TYPE = 'T' keeps base tables only, excluding
        ' views and aliases.
        Dim sSqlTables As String = "SELECT TABSCHEMA, TABNAME, CARD " & _
                                    " FROM SYSCAT.TABLES " & _
                                    " WHERE TABSCHEMA NOT LIKE 'SYS%' AND TYPE = 'T'"

        oTables = oManager.GetTable(sSqlTables, sConnectionString, iConnectionType)
        Dim oDataTable As DataTable

        Dim sSql As String

        sSql = ""
        ' The output table is built with the same column names the other collectors use, so
        ' ShowTable reads it unchanged.
        oDataTable = New DataTable
        oDataTable.Columns.Add(New DataColumn("Name"))
        oDataTable.Columns.Add("Rows", Type.GetType("System.Int64"))
        oDataTable.Columns.Add("Data_length", Type.GetType("System.Int64"))
        oDataTable.Columns.Add("Index_length", Type.GetType("System.Int64"))

        Dim i As Long
        Dim sSchema As String
        Dim sTable As String
        Dim lRows As Long

        For i = 0 To oTables.Rows.Count - 1
            sSchema = oTables.Rows(i).Item("TABSCHEMA") & ""

            sTable = oTables.Rows(i).Item("TABNAME") & ""
            ' CARD is the catalog statistic, and DB2 stores -1 until statistics are collected; any
            ' negative value triggers the exact count below.
            lRows = oTables.Rows(i).Item("CARD")

            ' The padded name goes both into the displayed name and into the ADMIN_GET_TAB_INFO
            ' argument.
            sTable = oManager.PadColumnName(sTable, sDbName, False)
            ' An empty sSchemaName keeps every schema; otherwise only an exact match passes.
            If sSchemaName = "" Or sSchemaName = sSchema Then
                Dim sName As String
                If sSchema = "" Then
                    sName = sTable
                Else
                    sName = sSchema & "." & sTable
                End If

                If sTableName = "" OrElse sTableName = sName Then
                    ' --- Bei HSQLDB funktioniert CARD nicht ---
                    If lRows < 0 Then
                        ' If the count fails, the error is swallowed and the negative CARD value
                        ' remains the row count.
                        Dim sSqlRowCount As String = "SELECT count(*) AS cnt FROM " & sName
                        Dim oReaderCount As New GenericDataReader(Application)
                        Try
                            oReaderCount.SetCommonDataReader(sSqlRowCount, sConnectionString, iConnectionType)
                            If oReaderCount.Read Then
                                lRows = oReaderCount.GetValue(0)
                            End If
                            oReaderCount.Close()
                        Catch ex As Exception
                        End Try
                    End If

                    ' A table is listed only when ADMIN_GET_TAB_INFO returns a row. A failure or
                    ' an empty result leaves it out, even when its row count is known.
                    Try
                        sSql = "SELECT data_object_p_size, index_object_p_size " & _
                                            "FROM TABLE( SYSPROC.ADMIN_GET_TAB_INFO('" & Replace(sSchema, "'", "''") & "', '" & Replace(sTable, "'", "''") & "' )) AS T"
                        Dim oReader As New GenericDataReader(Application)
                        oReader.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

                        If oReader.Read Then
                            Dim oOutRow As DataRow
                            oOutRow = oDataTable.NewRow

                            oOutRow.Item("Name") = sName
                            oOutRow.Item("Rows") = lRows
                            oOutRow.Item("Data_length") = oReader.GetValue(oReader.GetOrdinal("data_object_p_size"))
                            oOutRow.Item("Index_length") = oReader.GetValue(oReader.GetOrdinal("index_object_p_size"))
                            oDataTable.Rows.Add(oOutRow)
                        End If

                        oReader.Close()
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next

        Dim oDataView As New DataView(oDataTable)
        ShowTable(oDataView)

    End Sub

    ''' <summary>
    ''' Walks DbManager's schema table and calls sp_MStablespace for each kept table; that procedure
    ''' returns Rows, DataSpaceUsed and IndexSpaceUsed in KB.
    ''' </summary>
    Private Sub GetTableSpace_MsSql()

        Dim oManager As New DbManager(Application)


        Dim oSchemaTable As DataTable
        oSchemaTable = oManager.GetSchemaTable(sConnectionString, iConnectionType, "")

        Dim oDataTable As DataTable
        oDataTable = New DataTable
        oDataTable.Columns.Add(New DataColumn("Name"))
        oDataTable.Columns.Add("Rows", Type.GetType("System.Int64"))
        oDataTable.Columns.Add("Data_length", Type.GetType("System.Int64"))
        oDataTable.Columns.Add("Index_length", Type.GetType("System.Int64"))

        Dim i As Long
        Dim sSchema As String
        Dim sTable As String
        For i = 0 To oSchemaTable.Rows.Count - 1
            sSchema = oSchemaTable.Rows(i).Item("TABLE_SCHEMA") & ""

            sTable = oSchemaTable.Rows(i).Item("TABLE_NAME") & ""

            sTable = oManager.PadColumnName(sTable, sDbName, False)
            If sSchemaName = "" Or sSchemaName = sSchema Then
                Dim sName As String
                ' Tables in dbo or without a schema use the bare name, and others use
                ' schema.table. For example, dbo.Orders shows as Orders while sales.Orders stays
                ' sales.Orders, and a sTableName filter must use the same form.
                If sSchema = "" Or sSchema = "dbo" Then
                    sName = sTable
                Else
                    sName = sSchema & "." & sTable
                End If

                If sTableName = "" OrElse sTableName = sName Then

                    Dim oReader As New GenericDataReader(Application)

                    ' Any error, such as a missing procedure or an unreadable table, silently
                    ' drops that table from the list.
                    Try
                        oReader.SetCommonDataReader("sp_MStablespace '" & Replace(sName, "'", "''") & "'", sConnectionString, iConnectionType)


                        If oReader.Read Then
                            Dim oRow As DataRow
                            oRow = oDataTable.NewRow

                            oRow.Item("Name") = sName
                            oRow.Item("Rows") = oReader.GetValue(oReader.GetOrdinal("Rows"))
                            oRow.Item("Data_length") = oReader.GetValue(oReader.GetOrdinal("DataSpaceUsed"))
                            oRow.Item("Index_length") = oReader.GetValue(oReader.GetOrdinal("IndexSpaceUsed"))
                            oDataTable.Rows.Add(oRow)
                        End If

                        oReader.Close()
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next

        Dim oDataView As New DataView(oDataTable)
        ShowTable(oDataView)

    End Sub

    ''' <summary>
    ''' Walks the schema table like the SQL Server collector, but takes sizes from sp_spaceused and
    ''' falls back to count(*) when that yields nothing.
    ''' </summary>
    Private Sub GetTableSpace_Sybase()
        Dim oManager As New DbManager(Application)


        Dim oSchemaTable As DataTable
        oSchemaTable = oManager.GetSchemaTable(sConnectionString, iConnectionType, "")

        ' iCount counts sp_spaceused failures across the whole loop, not per table. After ten
        ' failures, every remaining table goes straight to the count(*) fallback.
        Dim iCount As Integer = 0

        Dim oDataTable As DataTable
        oDataTable = New DataTable
        oDataTable.Columns.Add(New DataColumn("Name"))
        oDataTable.Columns.Add("Rows", Type.GetType("System.Int64"))
        oDataTable.Columns.Add("Data_length", Type.GetType("System.Int64"))
        oDataTable.Columns.Add("Index_length", Type.GetType("System.Int64"))

        Dim i As Long
        Dim sSchema As String
        Dim sTable As String
        For i = 0 To oSchemaTable.Rows.Count - 1
            sSchema = oSchemaTable.Rows(i).Item("TABLE_SCHEMA") & ""

            sTable = oSchemaTable.Rows(i).Item("TABLE_NAME") & ""

            sTable = oManager.PadColumnName(sTable, sDbName, False)
            If sSchemaName = "" Or sSchemaName = sSchema Then
                Dim sName As String
                If sSchema = "" Or sSchema = "dbo" Then
                    sName = sTable
                Else
                    sName = sSchema & "." & sTable
                End If

                If sTableName = "" OrElse sTableName = sName Then

                    Dim oReader As New GenericDataReader(Application)
                    Dim bOK As Boolean = False
                    ' ------- Bis zu 10x Versuchen, die " sp_spaceused" Abfrage durchzuführen
                    If iCount < 10 Then
                        Try
                            oReader.SetCommonDataReader("sp_spaceused '" & Replace(sName, "'", "''") & "'", sConnectionString, iConnectionType)
                            If oReader.Read Then
                                Dim oRow As DataRow
                                oRow = oDataTable.NewRow

                                oRow.Item("Name") = sName
                                ' Val keeps only a leading number, so a size text without leading
                                ' digits becomes 0.
                                oRow.Item("Rows") = oReader.GetValue(oReader.GetOrdinal("rowtotal"))
                                ' sp_spaceused gives sizes as text such as "1234 KB"; Val keeps the number.
                                oRow.Item("Data_length") = Val(oReader.GetValue(oReader.GetOrdinal("data")))
                                oRow.Item("Index_length") = Val(oReader.GetValue(oReader.GetOrdinal("index_size")))
                                oDataTable.Rows.Add(oRow)
                                oReader.Close()

                                bOK = True
                            End If
                        Catch ex As Exception
                            iCount += 1
                        End Try
                    End If

                    ' This runs when sp_spaceused failed, returned no row, or was skipped. The
                    ' table is still listed with an exact count and 0 for both sizes; if this
                    ' query also fails, the table is left out.
                    If Not bOK Then
                        Try
                            oReader.SetCommonDataReader("select count(*) from " & sName, sConnectionString, iConnectionType)
                            If oReader.Read Then
                                Dim oRow As DataRow
                                oRow = oDataTable.NewRow

                                oRow.Item("Name") = sName
                                oRow.Item("Rows") = oReader.GetValue(0)
                                oRow.Item("Data_length") = 0
                                oRow.Item("Index_length") = 0
                                oDataTable.Rows.Add(oRow)
                            End If

                            oReader.Close()
                        Catch ex As Exception
                        End Try
                    End If

                End If
            End If
        Next

        Dim oDataView As New DataView(oDataTable)
        ShowTable(oDataView)

    End Sub

    ''' <summary>
    ''' Jet has no space figures, so each row count comes from count(*) and ShowTable is told to
    ''' omit the space columns.
    ''' </summary>
    Private Sub GetTableSpace_Jet()

        Dim oManager As New DbManager(Application)


        oManager.bShowViews = False    ' --- Views sind nicht auswertbar ----

        Dim oSchemaTable As DataTable
        oSchemaTable = oManager.GetSchemaTable(sConnectionString, iConnectionType, "")

        Dim oDataTable As DataTable
        oDataTable = New DataTable
        oDataTable.Columns.Add(New DataColumn("Name"))
        oDataTable.Columns.Add("Rows", Type.GetType("System.Int64"))

        Dim i As Long
        Dim sTable As String
        For i = 0 To oSchemaTable.Rows.Count - 1

            sTable = oSchemaTable.Rows(i).Item("TABLE_NAME") & ""

            ' Jet names carry no schema, so the filter compares the bare TABLE_NAME; the padded
            ' form appears only in the query text.
            If sTableName = "" OrElse sTableName = sTable Then

                Dim oReader As New GenericDataReader(Application)

                Try
                    oReader.SetCommonDataReader("select count(*) from " & oManager.PadColumnName(sTable, sDbName, False), sConnectionString, iConnectionType)
                    If oReader.Read Then
                        Dim oRow As DataRow
                        oRow = oDataTable.NewRow

                        oRow.Item("Name") = sTable
                        oRow.Item("Rows") = oReader.GetValue(0)
                        oDataTable.Rows.Add(oRow)
                    End If

                    oReader.Close()
                Catch ex As Exception
                End Try

            End If
        Next

        Dim oDataView As New DataView(oDataTable)
        ShowTable(oDataView, False)

    End Sub

End Class
