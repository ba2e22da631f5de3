Imports System.Web
Imports System.Web.SessionState
Imports System.Data.OleDb
Imports System.Data.Odbc

''' <summary>
''' shows table security information for one table
''' </summary>
Public Class viewSecurity
    Inherits DbAdminBase
    ''' <summary>
    ''' Shows the grants on a single table, taking the database, connection id and table name from
    ''' the query string and retargeting the connection to that database. GetTable builds a
    ''' privilege query in the dialect chosen by sDbName and runs it through DbManager. Every
    ''' dialect returns the columns GRANTEE, PRIVILEGE_TYPE and IS_GRANTABLE. Each result row is
    ''' written with a hidden hdnDel field and a delete icon that share the same index, so the
    ''' client-side Delete can find the matching revoke text.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, False)
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        sTableName = Request.QueryString("table")
        'Get Connection information
        SetConnection()
        ' Point the connection at the request's database
        UpdateConnectionStringDb()

    End Sub

    Public Sub GetTable()

        ' All three of connection id, database and table must be non-blank; otherwise nothing is
        ' written.
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Or Trim(sTableName) = "" Then
            Exit Sub
        End If
        ' Get Table content
        Dim myDbManager As New DbManager(Application)
        Dim sSql As String = ""
        ' Any sDbName starting with SQL uses INFORMATION_SCHEMA. A dotted name such as
        ' "dbo.Orders" is compared with TABLE_SCHEMA + '.' + TABLE_NAME, and a plain name with
        ' TABLE_NAME alone.
        If Left(sDbName, 3) = "SQL" Then
            sSql = "SELECT GRANTEE, PRIVILEGE_TYPE, IS_GRANTABLE  FROM INFORMATION_SCHEMA.TABLE_PRIVILEGES WHERE "
            If sTableName.IndexOf(".") <> -1 Then
                sSql &= " TABLE_SCHEMA + '.' + TABLE_NAME"
            Else
                sSql &= " TABLE_NAME"
            End If
            sSql &= " = '" & myDbManager.PadQuotes(sTableName) & "'"
        ElseIf sDbName = "ORA" Then
            ' Oracle columns are aliased to the shared names. A name without a dot is looked up
            ' with the database name used as OWNER.
            sSql = "SELECT GRANTEE, PRIVILEGE AS PRIVILEGE_TYPE, GRANTABLE AS IS_GRANTABLE  FROM DBA_TAB_PRIVS WHERE "
            If sTableName.IndexOf(".") <> -1 Then
                sSql &= " OWNER || '.' || TABLE_NAME = '" & myDbManager.PadQuotes(sTableName) & "'"
            Else
                sSql &= " TABLE_NAME = '" & myDbManager.PadQuotes(sTableName) & "' AND OWNER = '" & myDbManager.PadQuotes(sDatabaseName) & "'"
            End If
        ElseIf sDbName = "DB2" Then
            Dim sSel As String
            ' SYSCAT.TABAUTH has one flag column per privilege, so the grants are turned into rows
            ' by a UNION of one SELECT per flag, all with this FROM/WHERE tail.
            sSel = " FROM SYSCAT.TABAUTH WHERE "
            If sTableName.IndexOf(".") <> -1 Then
                sSel &= " TABSCHEMA || '.' || TABNAME = '" & myDbManager.PadQuotes(sTableName) & "'"
            Else
                sSel &= " TABNAME = '" & myDbManager.PadQuotes(sTableName) & "' AND TABSCHEMA = '" & myDbManager.PadQuotes(sDatabaseName) & "'"
            End If
            ' CONTROLAUTH='Y' is reported as CONTROL and never as grantable.
            sSql = "SELECT GRANTEE, 'CONTROL' AS PRIVILEGE_TYPE, 'N' AS IS_GRANTABLE " & sSel & " AND CONTROLAUTH='Y'"
            Dim sPriv As String
            Dim sPrivilege As String
            ' Each privilege adds two selects: flag 'Y' gives IS_GRANTABLE N, and flag 'G' gives
            ' Y. The REF column is labelled REFERENCES; for example, REFAUTH='G' yields
            ' "REFERENCES, Y".
            For Each sPriv In {"ALTER", "DELETE", "INDEX", "INSERT", "REF", "SELECT", "UPDATE"}
                sPrivilege = IIf(sPriv = "REF", "REFERENCES", sPriv)
                sSql &= " UNION SELECT GRANTEE, '" & sPrivilege & "' AS PRIVILEGE_TYPE, 'N' AS IS_GRANTABLE " & sSel & " AND " & sPriv & "AUTH='Y' " & _
                    "UNION SELECT GRANTEE, '" & sPrivilege & "' AS PRIVILEGE_TYPE, 'Y' AS IS_GRANTABLE " & sSel & " AND " & sPriv & "AUTH='G'"

            Next
        ElseIf sDbName = "MySql" Then
            ' MySql always filters by both table name and schema = database, without splitting
            ' dotted names.
            sSql = "SELECT GRANTEE, PRIVILEGE_TYPE, IS_GRANTABLE  FROM INFORMATION_SCHEMA.TABLE_PRIVILEGES WHERE TABLE_NAME = '" & myDbManager.PadQuotes(sTableName) & "' and TABLE_SCHEMA = '" & myDbManager.PadQuotes(sDatabaseName) & "'"

        End If
        ' Any other sDbName leaves sSql empty and writes nothing.
        If sSql = "" Then
            Exit Sub
        End If
        Dim myTable As DataTable
        myTable = myDbManager.GetTable(sSql, sConnectionString, iConnectionType)


        ' With no grants, no table or header is written at all.
        If myTable.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim i As Integer
        Dim sGrantee As String
        Dim sIsGrantable As String
        Dim sDelSql As String
        Dim sPrivilegeType As String
        Response.Write("<table border=1 cellspacing=1 width='100%'>" & vbCrLf)
        Response.Write("<tr>" & vbCrLf)
        Response.Write("<th>Grantee</th>" & vbCrLf)
        Response.Write("<th>Type</th>" & vbCrLf)
        Response.Write("<th>Is Grantable</th>" & vbCrLf)
        Response.Write("<th><br></th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)
        For i = 0 To myTable.Rows.Count - 1
            Response.Write("<tr>" & vbCrLf)
            sGrantee = myTable.Rows.Item(i).Item("GRANTEE") & ""
            sPrivilegeType = myTable.Rows.Item(i).Item("PRIVILEGE_TYPE") & ""
            sIsGrantable = myTable.Rows.Item(i).Item("IS_GRANTABLE") & ""
            ' Builds text such as "SELECT ON ? FROM bob", which leaves a ? where the table name
            ' goes. For SQL-type databases, a grantable privilege ("YES") also gets CASCADE.
            sDelSql = sPrivilegeType & " ON ? FROM " & sGrantee
            If Left(sDbName, 3) = "SQL" AndAlso sIsGrantable = "YES" Then
                sDelSql &= " CASCADE"
            End If

            Response.Write("<td>" & Server.HtmlEncode(sGrantee) & "</td>" & vbCrLf)
            Response.Write("<td>" & sPrivilegeType & "</td>" & vbCrLf)
            ' hdnDel plus i pairs with Delete(i) on the same row.
            Response.Write("<td>" & sIsGrantable & "<input type=hidden name=hdnDel" & i & " value=" & Chr(34) & Server.HtmlEncode(sDelSql) & Chr(34) & "></td>" & vbCrLf)
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")

            Response.Write("</tr>" & vbCrLf)
        Next i
        Response.Write("</table>")
        myTable.Dispose()

    End Sub

End Class
