Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class viewStatData
    Inherits DbAdminBase

    ''' <summary>
    ''' Statistic or column name from the "name" query string. For DB2 an empty value lists every
    ''' column, while Oracle and SQL Server embed it as given.
    ''' </summary>
    Private sStatName As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        RestoreSession(False, False)

        Me.sDatabaseName = Request.QueryString("db")
        Me.sConnectionId = Request.QueryString("connectionId")
        Me.sTableName = Request.QueryString("table")
        Me.sStatName = Request.QueryString("name")
        MyBase.SetConnection()
        MyBase.UpdateConnectionStringDb()

    End Sub

    ''' <summary>
    ''' Requires connection id, database name and table name, and writes directly to the response.
    ''' Any exception from the engine routines is caught and its message written HTML-encoded in
    ''' place of the report.
    ''' </summary>
    Sub GetTable()

        If Trim(Me.sConnectionId) = "" Or Trim(Me.sDatabaseName) = "" Or Trim(Me.sTableName) = "" Then
            ' default: do nothing
            Return
        End If

        Try

            ' each db type may have different stats
            If Left(Me.sDbName, 3) = "SQL" Then
                GetTable_SqlServer2000()
            End If

            If Me.sDbName = "DB2" Then
                GetTable_DB2()
            End If

            If Me.sDbName = "ORA" Then
                GetTable_ORA()
            End If

        Catch ex As Exception
            Response.Write(Server.HtmlEncode(ex.Message))
        End Try

    End Sub

    Private Sub GetTable_DB2()
        'gets table stats from db2

        Dim oDb As New DbManager(Application)
        Dim sSql As String

        sSql = "SELECT TYPE, SEQNO, COLVALUE, VALCOUNT, DISTCOUNT " & _
            " FROM SYSCAT.COLDIST WHERE "
        ' A dotted name such as "SALES.ORDERS" is matched against schema and table joined with a
        ' dot. A bare name is matched with sDatabaseName as the schema.
        If Me.sTableName.IndexOf(".") <> -1 Then
            sSql = sSql & " TABSCHEMA || '.' || TABNAME = '" & oDb.PadQuotes(Me.sTableName) & "'"
        Else
            sSql = sSql & " TABNAME = '" & oDb.PadQuotes(Me.sTableName) & "' AND TABSCHEMA = '" & oDb.PadQuotes(Me.sDatabaseName) & "'"
        End If

        ' Without a statistic name, distribution rows for every column of the table are returned.
        If Me.sStatName <> "" Then sSql = sSql & " AND COLNAME = '" & oDb.PadQuotes(Me.sStatName) & "'"

        ' add comments to columns
        Me.oColumnInfo = New Hashtable
        ' oColumnInfo is replaced with a fresh table holding only the TYPE note before
        ' GetSimpleTable renders the query.
        Me.oColumnInfo("TYPE") = "F = Frequency (most frequent value), Q = Quantile value"
        Response.Write(GetSimpleTable(sSql))

    End Sub

    Private Sub GetTable_ORA()
        'gets table stats from ora

        Dim oDb As New DbManager(Application)
        Dim sSql As String

        ' The clause ends with AND so that the table condition appended next completes the WHERE.
        sSql = "select ENDPOINT_NUMBER, ENDPOINT_VALUE, ENDPOINT_ACTUAL_VALUE  " & _
            " from DBA_TAB_HISTOGRAMS " & _
            " where column_name = '" & oDb.PadQuotes(Me.sStatName) & "' AND"
        If Me.sTableName.IndexOf(".") <> -1 Then
            sSql = sSql & " OWNER || '.' || TABLE_NAME = '" & oDb.PadQuotes(Me.sTableName) & "'"
        Else
            sSql = sSql & " TABLE_NAME = '" & oDb.PadQuotes(Me.sTableName) & "' AND OWNER = '" & oDb.PadQuotes(Me.sDatabaseName) & "'"
        End If

        Response.Write(GetSimpleTable(sSql))
    End Sub

    Private Sub GetTable_SqlServer2000()
        ' gets the report for SQl Server 2000 databases
        Dim oDbManager As New DbManager(Application)

        Dim sSql As String

        Dim ds As DataSet

        ' Wraps the statistic name in brackets and doubles each "]", so "ix]a" becomes [ix]]a].
        ' The table name goes through PadTableName for this engine.
        sSql = "DBCC SHOW_STATISTICS (" & oDbManager.PadTableName(Me.sTableName, Me.sDbName) & ", [" & Replace(Me.sStatName, "]", "]]") & "]) "
        ds = oDbManager.GetDataSet(sSql, Me.sConnectionString, Me.iConnectionType)

        ' With fewer than three result sets nothing is written, which avoids indexing a missing
        ' Tables(2).
        If ds.Tables.Count < 3 Then
            Return
        End If

        ' oColumnInfo is rebuilt before each of the three GetSimpleTable calls, so each section
        ' carries only its own column notes.
        Me.oColumnInfo = New Hashtable
        Me.oColumnInfo("Steps") = "Number of steps in the histogram"

        ' DBCC SHOW_STATISTICS returns 3 different tables

        ' Table 1
        Response.Write("<div class=ReportTitle>Statistics</div>" & vbCrLf)
        ' The three result sets arrive in order as header, density vector and histogram, and each
        ' index is written under its matching title.
        Response.Write(GetSimpleTable(ds.Tables(0)))

        Me.oColumnInfo = New Hashtable
        Me.oColumnInfo("All density") = "1 / distinct values"

        ' Table 2
        Response.Write("<hr>" & vbCrLf)
        Response.Write("<div class=ReportTitle>Density</div>" & vbCrLf)
        Response.Write(GetSimpleTable(ds.Tables(1)))

        Me.oColumnInfo = New Hashtable
        Me.oColumnInfo("RANGE_ROWS") = "Specifies how many rows are inside the range"
        Me.oColumnInfo("EQ_ROWS") = "Specifies how many rows are exactly equal to RANGE_HI_KEY"
        Me.oColumnInfo("DISTINCT_RANGE_ROWS") = "Specifies how many distinct rows are inside this range"
        Me.oColumnInfo("AVG_RANGE_ROWS") = "RANGE_ROWS/DISTINCT_RANGE_ROWS"

        ' Table 3
        Response.Write("<hr>" & vbCrLf)
        Response.Write("<div class=ReportTitle>Histogram</div>" & vbCrLf)
        Response.Write(GetSimpleTable(ds.Tables(2)))

        ' clean up memory
        ds.Dispose()

    End Sub

    End Class
