' Renders an HTML report of optimizer statistics for one table, choosing the query by the
' connection's database type. Page_Load reads the database, connection id, table and optional
' column from the query string, then sets up the connection before the page markup calls GetTable.
' GetTable sends the work to one vendor-specific routine. The DB2, Oracle and MySQL routines build
' a catalog query and pass it to the shared table writers. The SQL Server routine joins two system
' procedure results itself and writes rows with client-script links.
Option Strict Off
Option Explicit On 

Public Class viewStatistics
    Inherits DbAdminBase

    ''' <summary>
    ''' Optional filter from the "column" query value; an empty string means all columns or
    ''' statistics are shown.
    ''' </summary>
    Dim sColumnName As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session state is restored before the query values are read, so the values assigned below
        ' replace any restored ones.
        RestoreSession(False, False)

        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        sTableName = Request.QueryString("table")
        sColumnName = Request.QueryString("column")

        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    Public Sub GetTable()
        ' The first branch is empty, so a blank connection id, database or table writes nothing.
        ' Only the four listed database types produce output.
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Or Trim(sTableName) = "" Then
        ElseIf Left(sDbName, 3) = "SQL" Then
            GetTable_SqlServer()
        ElseIf sDbName = "DB2" Then
            GetTable_DB2()
        ElseIf sDbName = "ORA" Then
            GetTable_ORA()
        ElseIf sDbName = "MySql" Then
            GetTable_MySql()
        End If
    End Sub

    ' DB2
    Private Sub GetTable_DB2()
        Dim oDbManager As New DbManager(Application)
        Dim sSql As String = "SELECT COLNAME, COLCARD, HIGH2KEY, LOW2KEY, AVGCOLLEN, NUMNULLS, PCTINLINED, SUB_COUNT, SUB_DELIM_LENGTH, AVGCOLLENCHAR  FROM SYSSTAT.COLUMNS WHERE "
        ' A dotted name such as "HR.EMP" is matched against schema and table joined with a dot.
        ' Otherwise the db parameter supplies the schema.
        If sTableName.IndexOf(".") <> -1 Then
            sSql += " TABSCHEMA || '.' || TABNAME = '" & oDbManager.PadQuotes(sTableName) & "'"
        Else
            sSql += " TABNAME = '" & oDbManager.PadQuotes(sTableName) & "' AND TABSCHEMA = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
        End If

        If sColumnName <> "" Then
            sSql += " AND COLNAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
        End If

        ' The name of the column that holds column names is set before GetSimpleTable runs, and it
        ' differs by vendor.
        sStatColumn = "COLNAME"

        Response.Write(GetSimpleTable(sSql))
    End Sub

    ' Oracle
    Private Sub GetTable_ORA()
        Dim oDbManager As New DbManager(Application)
        Dim sSql As String = "SELECT * FROM DBA_TAB_STATISTICS WHERE "
        If sTableName.IndexOf(".") <> -1 Then
            sSql += " OWNER || '.' || TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'"
        Else
            sSql += " TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "' AND OWNER = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
        End If

        ' Table-level statistics are written first as a single row. The per-column statistics
        ' follow after a line break.
        Response.Write(GetOneRowTable(sSql))

        Response.Write("<br>")

        sSql = "SELECT COLUMN_NAME, NUM_DISTINCT, LOW_VALUE, HIGH_VALUE, DENSITY, NUM_NULLS, NUM_BUCKETS, LAST_ANALYZED, SAMPLE_SIZE, GLOBAL_STATS, USER_STATS, AVG_COL_LEN, HISTOGRAM  FROM DBA_TAB_COL_STATISTICS WHERE "
        If sTableName.IndexOf(".") <> -1 Then
            sSql += " OWNER || '.' || TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'"
        Else
            sSql += " TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "' AND OWNER = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
        End If

        If sColumnName <> "" Then
            sSql += " AND COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
        End If

        sStatColumn = "COLUMN_NAME"

        Response.Write(GetSimpleTable(sSql))
    End Sub

    ' MySQL
    Private Sub GetTable_MySql()
        Dim oDbManager As New DbManager(Application)
        ' Unlike DB2 and Oracle, this query ignores the column filter and always treats the table
        ' name as unqualified within the db schema.
        Dim sSql As String = "SELECT INDEX_NAME, NON_UNIQUE, SEQ_IN_INDEX, COLUMN_NAME, COLLATION, CARDINALITY, INDEX_TYPE  FROM INFORMATION_SCHEMA.STATISTICS WHERE TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "' and TABLE_SCHEMA = '" & oDbManager.PadQuotes(sDatabaseName) & "'"

        Response.Write(GetSimpleTable(sSql))
    End Sub

    ' SQL Server
    Private Sub GetTable_SqlServer()
        Dim oDbManager As New DbManager(Application)
        Dim dtTable As DataTable
        Dim dtStatColumns As DataTable
        
        Dim sSql As String
        Dim sStyle As String
        Dim sName As String
        Dim sColumns As String
        Dim sAuto As String
        Dim sUpdated As String

        ' Get stats by column
        sSql = "exec sp_helpstats " + oDbManager.PadTableName(sTableName, sDbName)
        ' sp_helpstats gives the key columns for each statistic. It is looked up per row below and
        ' may come back as Nothing.
        dtStatColumns = oDbManager.GetTable(sSql, sConnectionString, iConnectionType)

        sSql = "exec sp_autostats " + oDbManager.PadTableName(sTableName, sDbName)
        dtTable = oDbManager.GetTable(sSql, sConnectionString, iConnectionType)
        sStyle = ""

        ' If sp_autostats returns no rows, the routine leaves before writing any table markup, so
        ' the page shows nothing.
        If dtTable Is Nothing OrElse dtTable.Rows.Count = 0 Then Exit Sub

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Name</th>")
        Response.Write("<th>Columns</th>")
        Response.Write("<th>Auto</th>")
        Response.Write("<th>Last Updated</th>")
        Response.Write("<th></th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        Dim index As Long
        For index = 0 To dtTable.Rows.Count - 1
            sName = dtTable.Rows(index)("Index Name") & ""
            sAuto = dtTable.Rows(index)("AUTOSTATS") & ""
            sUpdated = dtTable.Rows(index)("Last Updated") & ""

            ' Square brackets are removed so the name can be matched against statistics_name and
            ' shown plainly.
            sName = Replace(Replace(sName, "[", ""), "]", "")
            sColumns = ""

            If Not dtStatColumns Is Nothing Then
                ' Single quotes are doubled for the DataTable filter syntax, so the name O'X
                ' becomes the filter 'O''X'.
                Dim rColumns() As DataRow = dtStatColumns.Select("statistics_name = '" & Replace(sName, "'", "''") & "'")

                If rColumns.Length > 0 Then
                    sColumns = rColumns(0)("statistics_keys") & ""
                End If
            End If

            ' With a column filter, a row appears only when its key list is exactly that column
            ' string. A statistic on several columns, such as "A, B", is skipped when filtering on
            ' "A".
            If sColumnName = "" OrElse sColumnName = sColumns Then
                sDatabaseName = Request.QueryString("db")
                sConnectionId = Request.QueryString("connectionId")
                sTableName = Request.QueryString("table")

                Response.Write("<tr " & sStyle & ">")

                Response.Write("<td id='dtName" & index & "'><a href='viewStatData.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&table=" & Server.UrlEncode(sTableName) & "&column=" & Server.UrlEncode(sColumnName) & "&name=" & Server.UrlEncode(sName) & "'> <img src='../images/Statistic.gif' border='0' width=18 height=14> " & Server.HtmlEncode(sName) & "</a></td>")
                Response.Write("<td align=center>" & Server.HtmlEncode(sColumns) & "</td>")

                ' The row index matches the dtName id. The second argument is 1 when AUTOSTATS
                ' reads ON and 0 otherwise.
                Response.Write("<td align=center><a href='JavaScript:Auto(" & index & "," & IIf(sAuto = "ON", 1, 0) & ")'>" & sAuto & "</a></td>")
                Response.Write("<td align=center><a href='JavaScript:Update(" & index & ")' title='Click to update'>" & sUpdated & "</a></td>")

                ' The delete icon appears only when sp_helpstats supplied key columns for this
                ' statistic.
                If sColumns = "" Then
                    Response.Write("<td align=center></td>")
                Else
                    Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & index & ")' style='cursor:pointer'></td>")
                End If

                Response.Write("</tr>" & vbCrLf)
            End If

            ' Shading switches on every row of dtTable, including rows skipped by the column
            ' filter, so shown rows may not strictly alternate.
            If sStyle = "" Then
                sStyle = " class=Shade"
            Else
                sStyle = ""
            End If

        Next

        Response.Write("</table>")

        dtTable.Dispose()
        
    End Sub

End Class
