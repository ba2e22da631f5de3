Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class viewRoles
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        RestoreSession(False, True)

        ' GetTable writes nothing unless this "db" value and the connection id are both non-blank.
        Me.sDatabaseName = Request.QueryString("db")
        Me.sConnectionId = Request.QueryString("connectionId")
        MyBase.SetConnection()
        MyBase.UpdateConnectionStringDb()

    End Sub

    ''' <summary>
    ''' Writes the role table straight into the response instead of returning it. It does nothing
    ''' for a blank connection id or database name, or for an engine other than SQL Server or DB2.
    ''' </summary>
    Sub GetTable()

        If Trim(Me.sConnectionId) = "" Or Trim(Me.sDatabaseName) = "" Then
            Return
        End If

        If Left(Me.sDbName, 3) = "SQL" Then
            GetTable_SqlServer()
        ElseIf Me.sDbName = "DB2" Then
            GetTable_DB2()
        End If

    End Sub

    Private Sub GetTable_DB2()
        'get all the roles from de db as a table
        Dim oDbManager As New DbManager(Application)
        Dim dt As DataTable
        Dim sSQL As String
        ' get db2 roles
        sSQL = "select ROLENAME, CREATE_TIME " & _
            " from SYSCAT.ROLES WHERE NOT ROLENAME LIKE 'SYSROLE_%'"

        ' In the LIKE pattern the underscore matches any single character, so names beginning
        ' "SYSROLE" plus any one character are excluded.
        dt = oDbManager.GetTable(sSQL, Me.sConnectionString, Me.iConnectionType)
        ' With no roles, not even the table header is written.
        If dt.Rows.Count = 0 Then Return

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Role Name</th>")
        Response.Write("<th>Create Time</th>")
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        Dim sClass As String = ""

        Dim sDb As String
        Dim i As Long
        Dim sRole As String
        Dim sCreateTime As String
        ' The db link value is read again from the query string, not from sDatabaseName, then
        ' trimmed and URL-encoded into each role link.
        sDb = Trim(Request.QueryString("db") & "")
        For i = 0 To dt.Rows.Count - 1
            sRole = Trim(dt.Rows(i).Item("ROLENAME") & "")
            sCreateTime = dt.Rows(i).Item("CREATE_TIME") & ""

            Response.Write("<tr " & sClass & ">")
            ' The name cell's id is "dtName" plus the row index, and the delete image passes that
            ' same index i to the client Delete function. Each button is paired with its name cell
            ' by number, for example row 2 uses dtName2 and Delete(2).
            Response.Write("<td id='dtName" & i & "'><a href='viewRole.aspx?connectionId=" & Server.UrlEncode(MyBase.sConnectionId & "") & "&db=" & Server.UrlEncode(sDb) & _
                "&role=" & Server.UrlEncode(sRole) & "'><img src='../images/ext/men.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sRole) & "</a></td>")
            ' The creation time is written as the text produced by string concatenation with "".
            Response.Write("<td>" & sCreateTime & "</td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            ' Alternates the row class: rows 0, 2 and 4 get none, while rows 1, 3 and 5 get class
            ' Shade.
            If sClass = "" Then
                sClass = " class=Shade"
            Else
                sClass = ""
            End If

        Next

        Response.Write("</table>")

    End Sub
    ''' <summary>
    ''' The SQL Server listing shows role names only, with no creation time or delete column.
    ''' </summary>
    Private Sub GetTable_SqlServer()
        'get all the roles from de db as a table
        Dim oDbManager As New DbManager(Application)
        Dim dt As DataTable
        Dim sSQL As String
        ' get SQL roles
        sSQL = "sp_helprole"

        dt = oDbManager.GetTable(sSQL, Me.sConnectionString, Me.iConnectionType)
        If dt.Rows.Count = 0 Then Return

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Role Name</th>")
        Response.Write("</tr>" & vbCrLf)

        Dim sClass As String = ""

        Dim sDb As String
        Dim i As Long
        Dim sRole As String
        sDb = Trim(Request.QueryString("db") & "")
        For i = 0 To dt.Rows.Count - 1
            ' Reads the RoleName column of the sp_helprole result, with DBNull becoming an empty
            ' string.
            sRole = dt.Rows(i).Item("RoleName") & ""

            Response.Write("<tr " & sClass & ">")
            Response.Write("<td><a href='viewRole.aspx?connectionId=" & Server.UrlEncode(MyBase.sConnectionId & "") & "&db=" & Server.UrlEncode(sDb) & _
                "&role=" & Server.UrlEncode(sRole) & "'><img src='../images/ext/men.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sRole) & "</a></td>")
            Response.Write("</tr>" & vbCrLf)

            If sClass = "" Then
                sClass = " class=Shade"
            Else
                sClass = ""
            End If

        Next

        Response.Write("</table>")

    End Sub


    End Class
