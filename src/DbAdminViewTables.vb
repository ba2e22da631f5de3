Imports System.Web
Imports System.Web.SessionState
Imports System.Data.OleDb
Imports System.Data.Odbc

''' <summary>
''' Lists all tables in the repository. Allows the deletion of tables
''' </summary>
Public Class DbAdminViewTables
    Inherits DbAnalyzerBase
    ''' <summary>
    ''' Lists the tables of one database as an HTML table with sort links, per-table links and
    ''' delete icons. Page_Load restores the session, takes the connection id from the query string,
    ''' loads the connection settings and points the connection string at the request's database.
    ''' The ShowTable override then writes the rows from the DataView it is given, using the same
    ''' query string for its sort order and for the database named in each row's link. Each delete
    ''' icon calls the client-side Delete with the row's position in the sorted view.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sConnectionId = Request.QueryString("connectionId")
        'Get Connection information
        SetConnection()
        ' Point the connection at the request's database
        UpdateConnectionStringDb()

    End Sub

    ''' <summary>
    ''' With no sort parameter the view is sorted by Rows, largest first. Name sorts ascending, and
    ''' any other value sorts descending; for example, sort=Data_length becomes "Data_length DESC".
    ''' </summary>
    Protected Overrides Sub ShowTable(ByRef oDataView As DataView, Optional ByVal bShowSpace As Boolean = True)

        Dim sSort As String
        sSort = "Rows"

        If Request.QueryString("sort") <> "" Then
            sSort = Request.QueryString("sort")
        End If

        If sSort = "Name" Then
            oDataView.Sort = sSort
        Else
            oDataView.Sort = sSort & " DESC"
        End If
        Response.Write("<table id='tblSpace' border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        ' Each header link keeps connectionId and db so that a re-sort stays on the same database.
        ' GetSortIcon gets the column and the current sort, so the icon appears next to the active
        ' column.
        Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&sort=Name'>Table Name</a> " & GetSortIcon("Name", sSort) & " </th>")
        Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&sort=Rows'>Rows</a> " & GetSortIcon("Rows", sSort) & "</th>")
        If bShowSpace Then
            Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&sort=Data_length'>Data Space Used KB</a> " & GetSortIcon("Data_length", sSort) & "</th>")
            Response.Write("<th><a href='?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&sort=Index_length'>Index Space Used KB</a> " & GetSortIcon("Index_length", sSort) & "</th>")
        End If
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)
        Dim sDatabase As String
        Dim sClass As String
        Dim iDx As Long
        Dim sTable As String
        ' Row links take db straight from the query string, trimmed. Header links use
        ' sDatabaseName instead.
        sDatabase = Trim(Request.QueryString("db") & "")
        sClass = ""
        Dim bIsView As Boolean
        Dim sRows As String
        Dim lDataSpace As Long
        Dim lIndexSpace As Long
        For iDx = 0 To oDataView.Count - 1
            sTable = oDataView(iDx).Item("Name")
            ' On MySql, a row with a null Data_length is treated as a view and skipped. It writes
            ' no row and does not flip the shading, but iDx still advances, so the dtName ids and
            ' Delete indexes can have gaps.
            bIsView = sDbName = "MySql" AndAlso IsDBNull(oDataView(iDx).Item("Data_length"))
            If Not bIsView Then
                Response.Write("<tr " & sClass & ">")
                Response.Write("<td id='dtName" & iDx & "'><a href='viewTable.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabase) & "&table=" & Server.UrlEncode(sTable) & "'><img src='../images/rolap/Dim.gif' border='0' width=17 height=18> " & Server.HtmlEncode(sTable) & "</a></td>")
                sRows = oDataView(iDx).Item("Rows") & ""
                ' A null or empty row count shows as a blank cell rather than being passed to
                ' FormatNumber.
                If sRows = "" Then
                    Response.Write("<td align=right><br/></td>")
                Else
                    Response.Write("<td align=right>" & FormatNumber(sRows, 0) & "</td>")
                End If
                If bShowSpace Then
                    lDataSpace = oDataView(iDx).Item("Data_length")
                    lIndexSpace = oDataView(iDx).Item("Index_length")
                    ' MySql lengths are divided by 1024 to show KB, and CInt rounds half to even.
                    ' For example, 1536 bytes gives 1.5 and shows as 2. Values from other
                    ' databases are written as read.
                    If sDbName = "MySql" Then
                        lDataSpace = CInt(lDataSpace / 1024)
                        lIndexSpace = CInt(lIndexSpace / 1024)
                    End If
                    Response.Write("<td align=right>" & FormatNumber(lDataSpace, 0) & "</td>")
                    Response.Write("<td align=right>" & FormatNumber(lIndexSpace, 0) & "</td>")
                End If
                Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iDx & ")' style='cursor:pointer'></td>")
                Response.Write("</tr>" & vbCrLf)
                ' Alternates the Shade class on every written row, so skipped views do not break
                ' the striping.
                If sClass = "" Then
                    sClass = " class=Shade"
                Else
                    sClass = ""
                End If
            End If
        Next iDx
        Response.Write("</table>")
    End Sub


End Class
