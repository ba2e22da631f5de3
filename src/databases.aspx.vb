' Lists the databases reachable through the connection named by connectionId, as an HTML table
' written straight into the response. Page_Load restores the session and sets up the connection.
' GetTable then picks a query by sDbName: INFORMATION_SCHEMA.SCHEMATA for MySql, sp_databases for
' SQL Server. Both routines render rows the same way: sorted by name, alternately shaded, each
' linking to viewDB.aspx and carrying a delete icon.
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class viewDatabases
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)

        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
    End Sub

    Sub GetTable()
        ' A blank connectionId writes nothing, and engines other than SQL Server and MySql also
        ' write nothing.
        If Trim(sConnectionId) = "" Then
            Exit Sub
        End If

        If Left(sDbName, 3) = "SQL" Then
            '99% accurate way to detect ms sql server addapt
            Call GetTable_SqlServer()
        ElseIf sDbName = "MySql" Then
            Call GetTable_MySql()
        End If
    End Sub

    Private Sub GetTable_MySql()
        Dim dtDatabases As DataTable, oView As DataView
        Dim iCount As Long, sRow As String, sDatabase As String
        Dim sql As String = "select * from INFORMATION_SCHEMA.SCHEMATA", sCharSet As String, sCollation As String

        Dim dbman As New DbManager(Application)
        dtDatabases = dbman.GetTable(sql, sConnectionString, iConnectionType)
        ' An empty result writes no table, not even the header row.
        If dtDatabases.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Database Name</th>")
        Response.Write("<th>Default Character Set</th>")
        Response.Write("<th>Default Collation</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        sRow = ""

        oView = New DataView(dtDatabases)
        ' Rows come out in name order, so iCount, used in the dtName cell id and in the Delete
        ' call, is the sorted position and not the position in dtDatabases.
        oView.Sort = "SCHEMA_NAME"

        For iCount = 0 To oView.Count - 1
            sDatabase = oView.Item(iCount).Item("SCHEMA_NAME") & ""
            sCharSet = oView.Item(iCount).Item("DEFAULT_CHARACTER_SET_NAME") & ""
            sCollation = oView.Item(iCount).Item("DEFAULT_COLLATION_NAME") & ""
            Response.Write("<tr " & sRow & ">")
            ' The database name is URL-encoded into the link, the whole URL is then
            ' attribute-encoded, and the visible text is HTML-encoded.
            Response.Write("<td id='dtName" & iCount & "'><a href='" & System.Web.HttpUtility.HtmlAttributeEncode("viewDB.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabase)) & "'><img src='../images/database_blue.gif' border='0' width=14 height=18> " & Server.HtmlEncode(sDatabase) & "</a></td>")
            Response.Write("<td align=center>" & Server.HtmlEncode(sCharSet) & "</td>")
            Response.Write("<td align=center>" & Server.HtmlEncode(sCollation) & "</td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCount & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            ' Toggling sRow gives every second row the Shade class, starting with the second row.
            If sRow = "" Then
                sRow = " class=Shade"
            Else
                sRow = ""
            End If
        Next

        Response.Write("</table>")

        oView.Dispose()
        dtDatabases.Dispose()
    End Sub

    Private Sub GetTable_SqlServer()
        Dim dtDatabases As DataTable, oView As DataView
        Dim iCount As Long, sRow As String, sDatabase As String, sDbSize As String
        Dim sql As String = "sp_databases"

        Dim dbman As New DbManager(Application)
        dtDatabases = dbman.GetTable(sql, sConnectionString, iConnectionType)
        If dtDatabases.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Database Name</th>")
        Response.Write("<th>Size (MB)</th>")
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        sRow = ""

        oView = New DataView(dtDatabases)
        oView.Sort = "DATABASE_NAME"

        For iCount = 0 To oView.Count - 1
            sDatabase = oView.Item(iCount).Item("DATABASE_NAME") & ""
            ' sp_databases reports DATABASE_SIZE in KB, so dividing by 1024 and formatting to two
            ' places gives MB; for example, 3072 becomes 3.00.
            sDbSize = FormatNumber(CInt(oView.Item(iCount).Item("DATABASE_SIZE")) / 1024, 2)
            Response.Write("<tr " & sRow & ">")
            Response.Write("<td id='dtName" & iCount & "'><a href='" & System.Web.HttpUtility.HtmlAttributeEncode("viewDB.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabase)) & "'><img src='../images/database_blue.gif' border='0' width=14 height=18> " & Server.HtmlEncode(sDatabase) & "</a></td>")
            Response.Write("<td align=center>" & sDbSize & "</td>")
            ' The delete icon passes the same sorted index as the dtName cell id of its row.
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCount & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            If sRow = "" Then
                sRow = " class=Shade"
            Else
                sRow = ""
            End If
        Next

        Response.Write("</table>")

        oView.Dispose()
        dtDatabases.Dispose()
    End Sub
End Class
