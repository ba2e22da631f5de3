Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class viewSessions
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        RestoreSession(False, True)

        Me.sDatabaseName = Request.QueryString("db")
        Me.sConnectionId = Request.QueryString("connectionId")
        MyBase.SetConnection()
        MyBase.UpdateConnectionStringDb()

    End Sub

    ''' <summary>
    ''' Returns the session listing as HTML for the chosen database. It returns an empty string for
    ''' a blank connection id or database name, or for an unrecognised engine.
    ''' </summary>
    Function GetTable() As String

        If Trim(Me.sConnectionId) = "" Or Trim(Me.sDatabaseName) = "" Then
            Return ""
        End If

        Dim oDbManager As New DbManager(Application)

        If Left(Me.sDbName, 3) = "SQL" Then
            ' Each branch except DB2 sets sDeleteColumn to the column that identifies a session
            ' before the table is built.
            sDeleteColumn = "SPID"
            ' sp_who2 lists sessions server-wide, and the filter keeps only rows whose DBName
            ' equals the selected database.
            Return GetFilterTable("sp_who2", "DBName = '" & oDbManager.PadQuotes(Me.sDatabaseName) & "'")
        End If

        If Me.sDbName = "ORA" Then
            sDeleteColumn = "session_id"
            Dim sSql As String
            ' Joins sid and serial# with a comma, so sid 45 and serial# 1203 give "45,1203". The
            ' (+) outer join keeps sessions with no current SQL, leaving sql_text empty. Only user
            ' sessions in the schema named by sDatabaseName are listed.
            sSql = "SELECT sess.sid || ',' || sess.serial# AS session_id, sess.process, sess.status, sess.state, sess.wait_class, blocking_session_status, sess.seconds_in_wait, sess.username, sess.schemaname, sql.sql_text " & _
                " FROM v$session sess, v$sql sql " & _
                " WHERE sql.sql_id(+) = sess.sql_id AND sess.type = 'USER' and sess.schemaname = '" & oDbManager.PadQuotes(Me.sDatabaseName) & "'"
            Return GetSimpleTable(sSql)
        End If

        If Me.sDbName = "DB2" Then
            ' Not filtered by sDatabaseName. It joins application snapshots to statement snapshots
            ' on agent_id, so an application appears once per matching statement row.
            Return GetSimpleTable("SELECT a.Agent_ID, a.Appl_Name, a.DB_Name, a.Auth_ID, a.Execution_ID " & _
                " FROM TABLE(SYSPROC.SNAPSHOT_APPL_INFO(CURRENT SERVER,-1)) as a inner join " & _
                "TABLE(SYSPROC.SNAPSHOT_STATEMENT(CURRENT SERVER,-1)) as b on a.agent_id = b.agent_id")
        End If

        If Me.sDbName = "MySql" Then
            Me.sDeleteColumn = "Id"
            Return GetSimpleTable("SHOW PROCESSLIST;")
        End If

        Return ""

    End Function


End Class
