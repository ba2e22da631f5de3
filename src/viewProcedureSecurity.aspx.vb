Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Data.Common

Public Class viewProcedureSecurity
    Inherits DbAdminBase

    Public sType As String = ""
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, False)
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        sTableName = Request.QueryString("table")
        sType = Request.QueryString("type")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    ''' <summary>
    ''' Writes an HTML grid of the grants on one procedure into the response. It builds a catalog
    ''' query for the dialect in sDbName, runs it through DbManager with the connection fields from
    ''' DbAdminBase, and emits one row per grant with a hidden revoke statement. Nothing is written
    ''' when the connection id, database or procedure name is blank, when sDbName matches no branch,
    ''' or when the query returns no rows.
    ''' </summary>
    Sub GetTable()
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Or Trim(sTableName) = "" Then
            Exit Sub
        End If

        Dim oDbManager As New DbManager(Application)
        Dim sSql As String = ""
        ' Left(sDbName, 3) sends both SQL2000 and SQL2005 here. Each inner branch ends its WHERE
        ' clause with the left-hand expression, and the comparison value is appended once after
        ' the inner If.
        If Left(sDbName, 3) = "SQL" Then
            If sDbName = "SQL2000" Then
                ' SQL2000 reads sysprotects and turns the numeric protecttype and action codes
                ' into names through spt_values rows of type 'T'.
                sSql = "select user_name(p.uid) as [user_name], " & _
                    "action.name as permission_name, " & _
                    "type.name as state_desc " & _
                    "from dbo.sysprotects p " & _
                    "inner join dbo.sysobjects o on p.id = o.id " & _
                    "inner join master.dbo.spt_values type on p.protecttype = type.number " & _
                    "inner join master.dbo.spt_values action on p.action = action.number " & _
                    "where type.type = 'T' and action.type = 'T' and "
                ' sTableName is schema.procedureName
                If Not sTableName.IndexOf(".") = -1 Then
                    ' A dot selects the owner-qualified comparison, e.g. 'dbo.GetOrders' must
                    ' equal user_name(o.uid) + '.' + o.name. Without a dot only o.name is
                    ' compared, so same-named procedures under different owners all match.
                    sSql &= " user_name(o.uid) + '.' + o.name"
                Else
                    sSql &= " o.name"
                End If

            ElseIf sDbName = "SQL2005" Then
                sSql = "select pr.name as [user_name], p.permission_name, p.state_desc " & _
                   "from sys.database_permissions p " & _
                   "join sys.objects o on p.major_id = o.object_id " & _
                   " join sys.schemas s on o.schema_id = s.schema_id " & _
                   " join sys.database_principals pr on p.grantee_principal_id = pr.principal_id " & _
                   " where "
                ' sTableName is schema.procedureName
                If Not sTableName.IndexOf(".") = -1 Then
                    sSql &= " s.name + '.' + o.name"
                Else
                    sSql &= " o.name"
                End If

            End If
            sSql &= " = '" & oDbManager.PadQuotes(sTableName) & "'"
        ElseIf sDbName = "ORA" Then
            sSql = "SELECT GRANTEE as user_name, " & _
                "PRIVILEGE AS permission_name, " & _
                "GRANTABLE  " & _
                "FROM DBA_TAB_PRIVS WHERE "

            ' For Oracle a dotted name is compared with OWNER || '.' || TABLE_NAME. A bare name is
            ' paired with the db query parameter as the owner.
            If Not sTableName.IndexOf(".") = -1 Then
                sSql &= " OWNER || '.' || TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'"
            Else
                sSql &= " TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "' AND " & _
                    "OWNER = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
            End If
        ElseIf sDbName = "DB2" Then
            sSql = "SELECT GRANTEE AS user_name, " & _
                "'Execute' AS permission_name, EXECUTEAUTH " & _
                "FROM SYSCAT.ROUTINEAUTH WHERE "

            If Not sTableName.IndexOf(".") = -1 Then
                sSql &= " SCHEMA || '.' || SPECIFICNAME = '" & oDbManager.PadQuotes(sTableName) & "'"
            Else
                sSql &= " SPECIFICNAME = '" & oDbManager.PadQuotes(sTableName) & "' AND " & _
                    "SCHEMA = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
            End If
        ElseIf sDbName = "MySql" Then
            ' procs_priv is keyed by Db and Routine_name, so the db parameter acts as the schema
            ' here and the procedure name is compared as given.
            sSql = "select User  as `user_name`, Proc_Priv as permission_name, Routine_type AS state_desc " & _
                " from `mysql`.`procs_priv` WHERE Routine_name = '" & oDbManager.PadQuotes(sTableName) & _
                    "' and Db = '" & oDbManager.PadQuotes(sDatabaseName) & "'"

        End If
        If sSql = "" Then
            Exit Sub
        End If

        Dim dtData As Data.DataTable = Nothing
        Try
            ' A failed query writes the exception message and ends the response, so the code below
            ' only runs with a filled table.
            dtData = oDbManager.GetTable(sSql, sConnectionString, iConnectionType)
        Catch ex As Exception
            Response.Write(ex.Message)
            Response.End()
        End Try
        If dtData.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim sName, sPermission, sState, sDelSql As String
        Response.Write("<table border=1 cellspacing=1 width='100%'>" & vbCrLf)
        Response.Write("<tr>" & vbCrLf)
        Response.Write("<th>Grantee</th>" & vbCrLf)
        Response.Write("<th>Permission</th>" & vbCrLf)
        Response.Write("<th>State</th>" & vbCrLf)
        Response.Write("<th><br></th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)
        Dim iCounter As Integer
        For iCounter = 0 To dtData.Rows.Count - 1
            Response.Write("<tr>" & vbCrLf)
            sName = dtData.Rows(iCounter)("user_name") & ""
            sPermission = dtData.Rows(iCounter)("permission_name") & ""
            sState = "GRANT"
            ' The default revoke text keeps a ? where the procedure name goes, e.g. permission
            ' EXECUTE for grantee bob gives 'EXECUTE ON ? FROM bob'. The dialect branches below
            ' extend or replace it.
            sDelSql = sPermission & " ON ? " & "FROM " & sName
            If Left(sDbName, 3) = "SQL" Then
                sState = dtData.Rows(iCounter)("state_desc")
                ' SQL Server will not revoke a permission granted with grant option unless CASCADE
                ' is given; either spelling of that state adds it.
                If sState = "GRANT_WITH_GRANT_OPTION" OrElse sState = "Grant_WGO" Then
                    sDelSql &= " CASCADE"
                End If
            ElseIf sDbName = "ORA" Then
                ' Oracle shows its GRANTABLE flag as the state. MySQL has no branch setting
                ' sState, so it keeps the default "GRANT".
                sState = dtData.Rows(iCounter)("GRANTABLE") & ""
            ElseIf sDbName = "DB2" Then
                sState = dtData.Rows(iCounter)("EXECUTEAUTH") & ""
                ' DB2 rows only carry execute authority, so the whole statement is replaced rather
                ' than extended.
                sDelSql = "EXECUTE ON PROCEDURE ? FROM " & sName & " RESTRICT "
            ElseIf sDbName = "MySql" Then
                ' The routine type from state_desc names the object kind, e.g. Execute on a
                ' procedure for app gives 'Execute ON PROCEDURE ? FROM  app'.
                sDelSql = sPermission & " ON " & dtData.Rows(iCounter)("state_desc") & " ? FROM  " & sName
            End If
            Response.Write("<td>" & Server.HtmlEncode(sName) & "</td>" & vbCrLf)
            Response.Write("<td>" & sPermission & "</td>" & vbCrLf)
            ' The hidden field is named hdnDel plus the row index, the same index the delete icon
            ' passes to Delete, which ties each icon to its revoke text.
            Response.Write("<td>" & sState & "<input type=hidden name=hdnDel" & iCounter & " value=""" & Server.HtmlEncode(sDelSql) & """></td>" & vbCrLf)
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCounter & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)
        Next
        Response.Write("</table>")

        dtData.Dispose()
    End Sub

End Class
