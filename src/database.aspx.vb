' Gathers properties of one database named in the query string and stores them in protected
' fields. It can also write file listings into the response. Page_Load restores the session, reads
' the db and connectionId parameters and sets up the connection before calling SetDatabaseProps.
' SetDatabaseProps picks a per-engine routine from sDbName: SQL Server, DB2, Access (JET) or
' MySql. Each routine fills only its own subset of fields, and the rest keep their empty defaults.
' GetDatabaseProps works on its own and writes HTML tables of files for SQL Server and DB2 only.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO

Public Class viewDB
    Inherits DbAdminBase
    ''' <summary>
    ''' Total size in megabytes, summed over the SQL Server files; it stays 0 for every other
    ''' engine.
    ''' </summary>
    Protected nDbSize As Double = 0
    Protected sOwner As String = ""
    Protected sCreatedDate As String = ""
    Protected sAutoCreateStats As String = ""
    Protected sAutoUpdateStats As String = ""
    Protected sAsynchronousUpdate As String = ""
    Protected sReadOnly As String = ""
    Protected sDateRestored As String = ""
    ''' <summary>
    ''' The fields from sDatabaseFile to sDatabaseModifiedDate describe the Access file and are set
    ''' only when that file exists on disk.
    ''' </summary>
    Protected sDatabaseFile As String = ""
    Protected sDatabaseFileSize As String = ""
    Protected sDatabaseCreationDate As String = ""
    Protected sDatabaseModifiedDate As String = ""
    Protected sDatabaseCreateSQL As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, False)

        ' The query-string values are assigned before SetConnection and UpdateConnectionStringDb
        ' run. All of this comes before SetDatabaseProps, whose queries use sConnectionString and
        ' iConnectionType.
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()

        Call SetDatabaseProps()
    End Sub

    Private Sub SetDatabaseProps()
        ' Without a database name nothing is queried, and every field keeps its default.
        If sDatabaseName = "" Then
            Exit Sub
        End If

        ' Any sDbName starting with SQL, such as SQL2005, takes the SQL Server path; an unmatched
        ' engine falls through and sets nothing.
        If Left(sDbName, 3) = "SQL" Then
            '99% accurate way to detect ms sql server addapt
            Call SetDatabaseProps_SQLServer()
        ElseIf sDbName = "DB2" Then
            Call SetDatabaseProps_DB2()
        ElseIf sDbName = "JET" Then
            Call SetDatabaseProps_Access()
        ElseIf sDbName = "MySql" Then
            ' A failing MySql query is swallowed, which leaves sDatabaseCreateSQL empty.
            Try
                Call SetDatabaseProps_MySql()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub SetDatabaseProps_DB2()
        Dim dreader As GenericDataReader
        Dim sql As String

        dreader = New GenericDataReader(Application)

        ' The earliest creation time among the catalog tables is what sCreatedDate receives.
        sql = "select min(create_time) from syscat.tables"
        dreader.SetCommonDataReader(sql, sConnectionString, iConnectionType)
        If dreader.Read Then
            sCreatedDate = dreader.GetValue(0)
        End If
        dreader.Close()
    End Sub

    Private Sub SetDatabaseProps_MySql()
        Dim dreader As GenericDataReader, dbman As DbManager
        Dim sql As String

        dreader = New GenericDataReader(Application)
        dbman = New DbManager(Application)

        sql = "SHOW CREATE DATABASE " & dbman.PadColumnName(Trim(sDatabaseName), sDbName, True)
        dreader.SetCommonDataReader(sql, sConnectionString, iConnectionType)
        If dreader.Read Then
            ' SHOW CREATE DATABASE returns the name in column 0 and the statement in column 1.
            sDatabaseCreateSQL = dreader.GetValue(1)
        End If
        dreader.Close()
    End Sub

    Private Sub SetDatabaseProps_Access()
        Dim oFileInfo As FileInfo

        ' The Data Source value of the connection string is taken as the path of the Access file.
        sDatabaseFile = GetConnectionStringValue("Data Source")

        If Trim(sDatabaseFile) = "" OrElse Not File.Exists(sDatabaseFile) Then
            Exit Sub
        End If

        oFileInfo = New FileInfo(sDatabaseFile)
        sDatabaseCreationDate = oFileInfo.CreationTime.ToLongDateString
        sDatabaseModifiedDate = oFileInfo.LastWriteTime.ToLongDateString
        sDatabaseFileSize = GetFileSize(oFileInfo.Length)
    End Sub

    Private Function GetFileSize(ByVal i As Long) As String
        Dim szSuffix As String() = New String() {"B", "KB", "MB", "GB"}
        Dim c As Integer = 0

        ' Divides by 1024 while the value is at least 1024 and a larger suffix remains, so GB is
        ' the top unit. CLng rounds each quotient to a whole number: 5000 bytes gives 4.88, which
        ' rounds to 5 and prints as "5 KB", and the 0.## format never shows decimals.
        While i >= 1024 AndAlso c + 1 < szSuffix.Length
            c += 1
            i = CLng(i / 1024)
        End While

        Return String.Format("{0:0.##} {1}", i, szSuffix(c))
    End Function

    Private Sub SetDatabaseProps_SQLServer()
        Dim dreader As GenericDataReader
        Dim sql As String

        dreader = New GenericDataReader(Application)

        ' sysfiles counts size in 8 KB pages, so pages times 8 gives KB and a further division by
        ' 1024 gives MB; for example, 1280 pages yield 10.
        sql = "select (sum(size) * (8192.0/1024.0)) / 1024.0 from dbo.sysfiles"
        dreader.SetCommonDataReader(sql, sConnectionString, iConnectionType)
        If dreader.Read Then
            nDbSize = dreader.GetValue(0)
        End If
        dreader.Close()

        'sp_msdbuseraccess is found on the master database
        'This is the only utility I've found (so far) that give the database creation date and database owner information
        sql = "exec sp_MSdbuseraccess N'db', N'" & Replace(sDatabaseName, "'", "''") & "'"
        ' Single quotes in the name above are doubled so it stays inside one string literal;
        ' O'Brien, for example, is sent as 'O''Brien'.
        dreader.SetCommonDataReader(sql, sConnectionString, iConnectionType)
        If dreader.Read Then
            ' The name filter leaves the one row of this database.
            sOwner = dreader.GetValue(dreader.GetOrdinal("owner"))
            sCreatedDate = dreader.GetValue(dreader.GetOrdinal("crdate"))
        End If
        dreader.Close()

        ' Only the exact value SQL2005 reads the statistics and read-only flags; other SQL
        ' versions leave those fields empty.
        If sDbName = "SQL2005" Then 'check sql server version
            'this statement only works for sql server 2005
            sql = "SELECT " &
                " is_auto_create_stats_on, is_auto_update_stats_on, is_auto_update_stats_async_on, is_read_only " &
                "FROM sys.databases where name = '" & Replace(sDatabaseName, "'", "''") & "'"
            dreader.SetCommonDataReader(sql, sConnectionString, iConnectionType)
            If dreader.Read Then
                ' Appending "" turns a DBNull value into an empty string.
                sAutoCreateStats = dreader.GetValue(dreader.GetOrdinal("is_auto_create_stats_on")) & ""
                sAutoUpdateStats = dreader.GetValue(dreader.GetOrdinal("is_auto_update_stats_on")) & ""
                sAsynchronousUpdate = dreader.GetValue(dreader.GetOrdinal("is_auto_update_stats_async_on")) & ""
                sReadOnly = dreader.GetValue(dreader.GetOrdinal("is_read_only")) & ""
            End If
            dreader.Close()
        End If

        sDateRestored = ""
        'Find last date the database was restored - set to be empty string if this can't be found
        sql = "select max(restore_date) as LastRestoreDate" &
           " from msdb..RestoreHistory  " &
           " where destination_database_name = '" & Replace(sDatabaseName, "'", "''") & "'"
        ' Reading msdb can fail, so errors here are swallowed rather than stopping the page.
        Try
            dreader.SetCommonDataReader(sql, sConnectionString, iConnectionType)
            If dreader.Read Then
                sDateRestored = dreader.GetValue(0) & ""
            End If
            dreader.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes HTML straight into the response, and engines other than SQL Server and DB2 produce
    ''' nothing.
    ''' </summary>
    Sub GetDatabaseProps()
        If sDatabaseName = "" Then
            Exit Sub
        End If

        If Left(sDbName, 3) = "SQL" Then
            '99% accurate way to detect ms sql server addapt
            Call GetDatabaseProps_SQLServer()
        ElseIf sDbName = "DB2" Then
            Call GetDatabaseProps_DB2()
        End If
    End Sub

    Private Sub GetDatabaseProps_DB2()
        Dim sql As String

        sql = "select TYPE, PATH from SYSIBMADM.DBPATHS"
        Response.Write("<div class=ReportTitle>Data Files</div>")
        Response.Write(GetSimpleTable(sql))
    End Sub

    Private Sub GetDatabaseProps_SQLServer()
        Dim sql As String

        '0x00 -- datafile
        '0x40 -- transaction file
        sql = "SELECT o.name as Name, o.filename as [File Name], o.size/128.0 as [Size (MB)], o.growth as Growth, case when o.maxsize>0 then o.maxsize/128.0 else NULL end as [Max Size (MB)] FROM dbo.sysfiles o WHERE o.groupid = (SELECT u.groupid FROM dbo.sysfilegroups u WHERE u.groupname = N'PRIMARY') and (o.status & 0x40) = 0"
        Response.Write("<div class=ReportTitle>Data Files</div>")
        Response.Write(GetSimpleTable(sql))

        ' Here the 0x40 bit must be set, and no filegroup filter applies.
        sql = "SELECT name as Name, filename as [File Name], size/128.0 as [Size (MB)], growth as Growth, case when maxsize>0 then maxsize/128.0 else NULL end as [Max Size (MB)] FROM dbo.sysfiles WHERE (status & 0x40) <> 0"
        Response.Write("<div class=ReportTitle>Transaction Files</div>")
        Response.Write(GetSimpleTable(sql))
    End Sub
End Class
