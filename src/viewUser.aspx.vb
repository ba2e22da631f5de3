' Shows and edits one database user's rights for the connection and database named in the query
' string, branching on sDbName between SQL Server and MySQL. For SQL Server, Page_Load calls
' SetSelected_SqlServer, which collects the user's roles into oSelected and the sSelected option
' list. GetAvailable must run after that so it can leave out roles the user already holds. For
' MySQL, GetTable_MySql renders one checkbox per privilege plus a hidden hdnNew flag when no row
' exists, and a posted btnUpdate sends those same chk fields to Save_MySql. GetSecTables
' separately lists object-level permissions.
Imports System.Collections
Public Class viewUser
    Inherits DbAdminBase
    Public sUser As String = ""
    Public sSelected As String = ""
    Public bMySqlDbAccess As Boolean = True

    ''' <summary>
    ''' Role names already held by sUser, filled by SetSelected_SqlServer and read by GetAvailable
    ''' to keep the two lists disjoint.
    ''' </summary>
    Dim oSelected As New Hashtable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)
        sUser = Request.QueryString("user")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()

        ' Any name starting with "SQL" (SQL2000, SQL2005 or others) takes the role path, while
        ' only the exact value "MySql" can save.
        If Left(sDbName, 3) = "SQL" Then
            SetSelected_SqlServer()
        ElseIf sDbName = "MySql" Then
            ' Saving happens only on a post carrying the btnUpdate field, so a plain GET just
            ' displays.
            If Request.Form("btnUpdate") <> "" Then
                Save_MySql()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes nothing when sDbName is not one of the three handled values.
    ''' </summary>
    Public Sub GetSecTables()
        Dim sQuery As String = ""
        Dim oDb As New DbManager(Application)
        If sDbName = "SQL2000" Then
            sQuery = "select user_name(o.uid) as schema_name, o.name as object_name, type.name as type_name, action.name as action_name " & _
                "from dbo.sysprotects p inner join dbo.sysobjects o on p.id = o.id " & _
                "inner join master.dbo.spt_values type on p.protecttype = type.number " & _
                "inner join master.dbo.spt_values action on p.action = action.number " & _
                "where type.type = 'T' and action.type = 'T' " & _
                "AND user_name(p.uid) = '" & oDb.PadQuotes(sUser) & "' " & _
                "order by 1,2,3,4"
        ElseIf sDbName = "SQL2005" Then
            sQuery = "select s.name as [schema], o.name as object, p.permission_name, p.state_desc " & _
                "from sys.database_permissions p " & _
                "join sys.objects o on p.major_id = o.object_id " & _
                " join sys.schemas s on o.schema_id = s.schema_id " & _
                " join sys.database_principals pr on p.grantee_principal_id = pr.principal_id " & _
                " where pr.name = '" & oDb.PadQuotes(sUser) & "' " & _
                "order by 1,2,3,4"
        ElseIf sDbName = "MySql" Then
            sQuery = "SELECT TABLE_NAME, PRIVILEGE_TYPE, IS_GRANTABLE " & _
                " FROM INFORMATION_SCHEMA.TABLE_PRIVILEGES " & _
                "WHERE GRANTEE like '''" & oDb.PadQuotes(sUser) & "''@%' and TABLE_SCHEMA = '" & oDb.PadQuotes(sDatabaseName) & "'"
        End If

        If sQuery = "" Then
            '//NA
            Exit Sub
        End If

        Response.Write(GetSimpleTable(sQuery))
    End Sub

    Private Sub Save_MySql()
        ' Without a user name there is no row to insert or update.
        If sUser = "" Then Exit Sub
        ' hdnNew is written by GetTable_MySql only when no mysql.db row was found, so it selects
        ' insert or update.
        Dim bNew As Boolean = (Request.Form("hdnNew") = "1")
        Dim oDb As New DbManager(Application)

        Dim sFields As String = ""
        ' The list order must match the column order in the insert below, because new rows get
        ' bare values by position.
        Dim sPrivs As String = "Select,Insert,Update,Delete,Create,Drop,Grant,References,Index,Alter"
        Dim a() As String = sPrivs.Split(","c)
        Dim i As Integer
        For i = 0 To a.Length - 1
            Dim sPriv As String = Trim(a(i))
            ' A box that is not ticked is not posted, so its absence means 'N'.
            Dim sState As String = IIf(Request.Form("chk" & sPriv) <> "", "Y", "N")
            If sFields <> "" Then sFields += ", "
            ' With Select ticked and the rest not, new gives "'Y', 'N', ..." and update gives
            ' "Select_priv = 'Y', Insert_priv = 'N', ...".
            If bNew Then
                sFields += "'" & sState & "'"
            Else
                sFields += sPriv & "_priv = '" & sState & "'"
            End If
        Next

        Dim sQuery As String
        If bNew Then
            ' Host '%' makes the new row apply to the user from any host.
            sQuery = "insert into mysql.db(host, db, user, Select_priv,Insert_priv,Update_priv,Delete_priv,Create_priv,Drop_priv,Grant_priv,References_priv,Index_priv,Alter_priv) " & _
                    "values('%','" & oDb.PadQuotes(sDatabaseName) & "', '" & oDb.PadQuotes(sUser) & "', " & sFields & ")"
        Else
            sQuery = "update mysql.db set " & sFields & " where User = '" & oDb.PadQuotes(sUser) & "' and db = '" & oDb.PadQuotes(sDatabaseName) & "'"
        End If

        oDb.ExecuteCommand(sQuery, iConnectionType, sConnectionString)
    End Sub

    Protected Sub GetTable_MySql()
        If sUser = "" Then
            '//NA
            Exit Sub
        End If
        Dim oDb As New DbManager(Application)

        '//determine if exists already
        Dim sQuery As String = "select Select_priv, Insert_priv, Update_priv, Delete_priv, " & _
            "Create_priv, Drop_priv,  Grant_priv, References_priv, Index_priv, Alter_priv " & _
            "from mysql.db  where User = '" & oDb.PadQuotes(sUser) & "' and db = '" & oDb.PadQuotes(sDatabaseName) & "'"

        Dim dt As DataTable = Nothing
        Try
            ' A failure here, for example no right to read mysql.db, switches the page to the
            ' read-only INFORMATION_SCHEMA view.
            dt = oDb.GetTable(sQuery, sConnectionString, iConnectionType)
        Catch ex As Exception
            bMySqlDbAccess = False
        End Try
        ' When mysql.db is readable but has no row for this user and database, the boxes show
        ' unchecked and hdnNew marks the row for insert.
        If Not bMySqlDbAccess Then
            sQuery = "select PRIVILEGE_TYPE from INFORMATION_SCHEMA.SCHEMA_PRIVILEGES " & _
                " where GRANTEE like '''" & oDb.PadQuotes(sUser) & "''@%' and TABLE_SCHEMA = '" & oDb.PadQuotes(sDatabaseName) & "'"
            dt = oDb.GetTable(sQuery, sConnectionString, iConnectionType)
        End If
        ' In both branches an empty result means no existing grant, which also drives the hdnNew
        ' flag below.
        Dim bNew As Boolean = (dt.Rows.Count = 0)

        Response.Write("<table border=0 cellspacing=1>")

        Dim sPrivs As String = "Select,Insert,Update,Delete,Create,Drop,Grant,References,Index,Alter"
        Dim a() As String = sPrivs.Split(","c)
        Dim i As Integer
        For i = 0 To a.Length - 1
            Dim sPriv As String = a(i)
            Response.Write("<tr>")
            If bMySqlDbAccess Then
                If bNew Then
                    Response.Write("<td align=center>" & GetCheckbox(sPriv, "") & "</td>" & vbCrLf)
                Else
                    ' Column values are 'Y' or 'N', and a null value concatenated with "" becomes
                    ' empty and shows unchecked.
                    Response.Write("<td align=center>" & GetCheckbox(sPriv, dt.Rows(0)(sPriv & "_priv") & "") & "</td>" & vbCrLf)
                End If
            Else
                ' INFORMATION_SCHEMA reports privilege names in upper case, so "References" is
                ' matched as 'REFERENCES'.
                Dim bChecked As Boolean = (dt.Select("PRIVILEGE_TYPE = '" & UCase(Trim(sPriv)) & "'").Length > 0)
                Response.Write("<td align=center>" & GetCheckboxByFlag(sPriv, bChecked) & "</td>" & vbCrLf)
            End If

            ' The label's for value equals the checkbox id built by GetCheckbox, so clicking the
            ' name toggles the box.
            Response.Write("<td><label for=chk" & sPriv & ">" & sPriv & "</label></td>" & vbCrLf)

            Response.Write("</tr>" & vbCrLf)
        Next
        Response.Write("</table>")
        ' Save_MySql reads this field on the next post to choose insert over update.
        If bNew Then Response.Write("<input type='hidden' name='hdnNew' value='1'>" & vbCrLf)
    End Sub

    Private Function GetCheckbox(ByVal sType As String, ByVal s As String) As String
        ' Only an exact "Y" checks the box, and the 'Y' value and chk prefix are what Save_MySql
        ' reads back.
        Return "<input name='chk" & sType & "' id='chk" & sType & "' type=checkbox value='Y'" & IIf(s = "Y", " checked ", "") & ">"
    End Function
    Private Function GetCheckboxByFlag(ByVal sType As String, ByVal bChecked As Boolean) As String
        Return "<input name='chk" & sType & "' id='chk" & sType & "' type=checkbox value='Y'" & IIf(bChecked, " checked ", "") & ">"
    End Function
    Private Sub SetSelected_SqlServer()
        If sUser = "" Then
            '//NA
            Exit Sub
        End If
        ' sp_helprolemember returns every role membership in the database, so rows are filtered to
        ' sUser below.
        Dim sQuery As String = "exec sp_helprolemember"
        Dim oDb As New DbManager(Application)
        Dim dt As DataTable
        dt = oDb.GetTable(sQuery, sConnectionString, iConnectionType)
        If dt.Rows.Count = 0 Then
            'NA
            Exit Sub
        End If

        Dim dv As New DataView(dt)
        ' Sorting lists the user's roles alphabetically in the selected box.
        dv.Sort = "MemberName, DbRole"
        Dim i As Long
        For i = 0 To dv.Count - 1
            Dim sMemberName As String = dv(CInt(i))("MemberName") & ""
            If sMemberName = sUser Then
                Dim sRoleName As String = dv(CInt(i))("DbRole") & ""
                ' The key check keeps a role from being listed twice if it appears in more than
                ' one row.
                If Not oSelected.ContainsKey(sRoleName) Then
                    oSelected.Add(sRoleName, True)
                    sSelected += "<option value=""" & Server.HtmlEncode(sRoleName) & """>" & Server.HtmlEncode(sRoleName) & "</option>" & vbCrLf
                End If
            End If
        Next
    End Sub

    Public Function GetAvailable() As String
        ' Only SQL Server with a chosen user has roles to offer, and everything else yields an
        ' empty list.
        If sUser <> "" AndAlso Left(sDbName, 3) = "SQL" Then
        Else
            Return ""
        End If

        Dim sQuery As String = "sp_helprole"
        Dim oDb As New DbManager(Application)
        Dim dt As DataTable
        dt = oDb.GetTable(sQuery, sConnectionString, iConnectionType)
        If dt.Rows.Count = 0 Then
            Return ""
        End If

        Dim sOptions As String = ""

        Dim dv As New DataView(dt)
        dv.Sort = "RoleName"
        Dim i As Long
        For i = 0 To dv.Count - 1
            Dim sRoleName As String = dv(CInt(i))("RoleName") & ""
            ' Relies on oSelected already being filled during Page_Load, otherwise every role,
            ' including held ones, would be offered.
            If Not oSelected.ContainsKey(sRoleName) Then
                sOptions += "<option value=""" & Server.HtmlEncode(sRoleName) & """>" & Server.HtmlEncode(sRoleName) & "</option>" & vbCrLf
            End If
        Next

        Return sOptions
    End Function
End Class
