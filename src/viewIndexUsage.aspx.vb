Imports System.Text.RegularExpressions

Public Class viewIndexUsage
    Inherits DbAdminBase

#Region "Page_Load"
    ''' <summary>
    ''' sConnectionId and sDatabaseName are assigned from the query string before SetConnection and
    ''' UpdateConnectionStringDb are called, after the session is restored.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString.Item("connectionId")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub
#End Region

#Region "GetTable"
    ''' <summary>
    ''' Builds a vendor-specific index-usage query, appends an ORDER BY and returns the markup
    ''' produced by GetSimpleTable. It returns an empty string when either query parameter is
    ''' missing or only whitespace.
    ''' </summary>
    Public Function GetTable() As String
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Then
            Return ""
        End If
        Dim oManager As New DbManager(Application)
        Dim sSql As String = ""

        ' The SQL Server query left-joins every index to the operational and usage stats views.
        ' The WHERE clause then drops indexes with no operational-stats row, indexes with no name
        ' (heaps) and primary keys.
        If sDbName = "SQL2005" Then
            ' indexing usage stats in general, not just particular indices (OBJECT_ID is table #, INDEX_ID is index #)
            ' S.USER_SEEKS +S.USER_SCANS + S.USER_LOOKUPS - total usage
            ' A.LEAF_INSERT_COUNT + A.LEAF_UPDATE_COUNT + A.LEAF_DELETE_COUNT - total modifications
            sSql = "SELECT SCHEMA_NAME(T.schema_id) + '.' + OBJECT_NAME(I.[OBJECT_ID]) AS TABLE_NAME, " & _
                 " I.[NAME] AS INDEX_NAME, " & _
                    "S.USER_SCANS, S.USER_SEEKS, S.USER_LOOKUPS, S.USER_UPDATES, " & _
                    " A.LEAF_INSERT_COUNT, A.LEAF_UPDATE_COUNT, A.LEAF_DELETE_COUNT " & _
                    " FROM SYS.INDEXES I LEFT JOIN sys.tables T on T.[OBJECT_ID] = I.[OBJECT_ID] LEFT JOIN SYS.DM_DB_INDEX_OPERATIONAL_STATS (DB_ID(),NULL,NULL,NULL ) A ON I.[OBJECT_ID] = A.[OBJECT_ID] AND I.INDEX_ID = A.INDEX_ID " & _
                    " LEFT JOIN SYS.DM_DB_INDEX_USAGE_STATS S ON I.[OBJECT_ID] = S.[OBJECT_ID] AND I.INDEX_ID = S.INDEX_ID AND S.DATABASE_ID = DB_ID() " & _
                    "WHERE OBJECTPROPERTY(A.[OBJECT_ID],'IsUserTable') = 1 and I.[NAME] IS NOT NULL AND is_primary_key = 0"
            ' Descriptions are keyed by the exact column names the SQL Server query returns.
            oColumnInfo = New Hashtable
            oColumnInfo.Add("USER_SCANS", "Number of scans by user queries.")
            oColumnInfo.Add("USER_SEEKS", "Number of seeks by user queries.")
            oColumnInfo.Add("USER_LOOKUPS", "Number of bookmark lookups by user queries.")
            oColumnInfo.Add("USER_UPDATES", "Number of updates by user queries.")
            oColumnInfo.Add("LEAF_INSERT_COUNT", "Cumulative count of leaf-level inserts.")
            oColumnInfo.Add("LEAF_UPDATE_COUNT", "Cumulative count of leaf-level updates.")
            oColumnInfo.Add("LEAF_DELETE_COUNT", "Cumulative count of leaf-level deletes.")
        ElseIf (sDbName = "ORA") Then
            ' The Oracle query lists indexes whose owner is the schema named by sDatabaseName.
            ' MONITORING is 'YES' when bit 65536 of the index flags is set, and USED is bit 1 of
            ' the object_usage flags. USED is NULL when the left join finds no usage row.
            sSql = "select t.name TABLE_NAME, io.name INDEX_NAME, CONSTRAINT_TYPE AS UNIQUENESS, " & _
                  " decode(bitand(i.flags, 65536), 0, 'NO', 'YES') MONITORING, bitand(ou.flags, 1) USED, " & _
                  " ou.start_monitoring, ou.end_monitoring from sys.obj$ io " & _
                  " inner join sys.user$ u on io.owner# = u.user# " & _
                  " inner join sys.ind$ i on i.obj# = io.obj# " & _
                  " inner join sys.obj$ t on t.obj# = i.bo# " & _
                  " left join all_constraints ind on ind.constraint_name = io.name and ind.owner = u.name " & _
                  " left join sys.object_usage ou on io.obj# = ou.obj# " & _
                  "WHERE u.name = '" & oManager.PadQuotes(sDatabaseName) & "'"
            ' sEnableColumn is set only in the Oracle branch.
            sEnableColumn = "MONITORING"
      End If
             
        ' Both flags are set for every vendor before the table is built.
        bDeleteRow = True
        bShowSort = True
        Dim sSort As String = Request.Form("hdnSort")
        ' The posted sort is appended only if it is a comma-separated list of column tokens, each
        ' optionally followed by ASC or DESC. A token is word characters and dots, or a bracketed
        ' name that may contain spaces. For example, "[INDEX_NAME] desc, 1" passes, but anything
        ' containing a semicolon or a quote fails.
        If sSort <> "" AndAlso Regex.IsMatch(sSort, "^\s*(?:\[[\w\s\.]+\]|[\w\.])+(?:\s+(?:ASC|DESC))?\s*(?:,\s*(?:\[[\w\s\.]+\]|[\w\.])+(?:\s+(?:ASC|DESC))?\s*)*$", RegexOptions.IgnoreCase) Then
            sSql &= " ORDER BY " & sSort
        Else
            ' The default sorts by the first two output columns, which in both queries are the
            ' table name and then the index name.
            sSql &= " ORDER BY 1,2"
        End If
      
        Return GetSimpleTable(sSql)
    End Function
#End Region
End Class
