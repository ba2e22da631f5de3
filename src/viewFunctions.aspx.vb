' Lists the user-defined functions of one database as an HTML table written straight to the
' response. Each row links to viewProcedure.aspx and carries a delete icon. Page_Load copies the
' db and connectionId query values into the shared fields and prepares the connection through the
' base class. GetTable then checks both values and picks a per-engine method from sDbName. Each
' engine method queries its own catalog through DbManager, wraps the result in a DataView, and
' writes a header, rows with alternating shading, and the closing tag.
Option Strict Off
Option Explicit On 
Imports System.Data

Public Class viewFunctions
  Inherits DbAdminBase


  ''' <summary>
  ''' RestoreSession runs before the query values are copied into the shared fields, and
  ''' SetConnection and UpdateConnectionStringDb run after. The connection string and type used by
  ''' every GetTable_ method therefore reflect this request's connection and database.
  ''' </summary>
  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    RestoreSession(False, True)
    sDatabaseName = Request.QueryString("db")
    sConnectionId = Request.QueryString("connectionId")
    SetConnection()
    UpdateConnectionStringDb()
  End Sub

  Sub GetTable()
    ' A blank or whitespace-only connection id or database name produces no output at all.
    If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Then
      Exit Sub
    End If
    ' Any engine code starting with SQL, such as SQL2000, takes the SQL Server path; an engine
    ' code matching none of the branches writes nothing.
    If Left(sDbName, 3) = "SQL" Then
      GetTable_SqlServer()
    ElseIf sDbName = "DB2" Then
      GetTable_DB2()
    ElseIf sDbName = "ORA" Then
      GetTable_ORA()
    ElseIf sDbName = "MySql" Then
      GetTable_MySql()
    End If
  End Sub

  Private Sub GetTable_DB2()
    Dim dvTable As DataView
    Dim dbm As New DbManager(Application)
    Dim dTable As DataTable
    Dim sClass, sSql As String
    Dim i As Long
    Dim sProcName, sCreateDate, sImageName, sType As String
    ' System schemas are excluded and ROUTINETYPE 'F' keeps functions only; sorting is done in SQL
    ' here, so the DataView below stays in query order.
    sSql = "select ROUTINESCHEMA, ROUTINENAME, FUNCTIONTYPE, CREATE_TIME " & _
        " from SYSCAT.ROUTINES where NOT ROUTINESCHEMA IN ('SYSCAT', 'SYSIBM', 'SYSIBMADM', 'SYSSTAT', 'SYSTOOLS','SYSPROC','SYSFUN') and ROUTINETYPE = 'F'" & _
        " order by ROUTINESCHEMA, ROUTINENAME"
    dTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
    ' An empty result exits before any markup, so the page shows no table and not even a header
    ' row.
    If dTable.Rows.Count = 0 Then
      Exit Sub
    End If
    Response.Write("<table border=1 cellspacing=1 width='100%'>")
    Response.Write("<tr>")
    Response.Write("<th>Function Name</th>")
    Response.Write("<th>Create Date</th>" & vbCrLf)
    Response.Write("<th>Delete</th>" & vbCrLf)
    Response.Write("</tr>" & vbCrLf)
    ' sClass alternates per written row: row 0 gets no class, row 1 gets class=Shade, row 2 none
    ' again, and so on.
    sClass = ""
    dvTable = New DataView(dTable)
    For i = 0 To dvTable.Count - 1
      ' The shown and linked name is schema-qualified; for example, schema S and routine F give
      ' S.F.
      sProcName = dvTable(CInt(i))("ROUTINESCHEMA") & "." & dvTable(CInt(i))("ROUTINENAME")
      sType = dvTable(CInt(i))("FUNCTIONTYPE") & ""
      sCreateDate = dvTable(CInt(i))("CREATE_TIME") & ""
      ' FUNCTIONTYPE 'T' marks a table function and gets its own icon; any other value, including
      ' an empty one from a null, gets the plain function icon.
      sImageName = IIf(sType = "T", "TableFunction.gif", "Function.gif")
      Response.Write("<tr " & sClass & ">")
      ' Each query value is URL-encoded for the query string and then HTML-encoded because it sits
      ' inside a single-quoted href attribute. The cell id dtName plus i and the Delete(i) handler
      ' use the same index, so a row's name cell and delete icon carry the same number.
      Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=f&connectionId=" & Server.HtmlEncode(Server.UrlEncode(sConnectionId)) & "&db=" & Server.HtmlEncode(Server.UrlEncode(sDatabaseName)) & "&sp=" & Server.HtmlEncode(Server.UrlEncode(sProcName)) & "'><img src='../images/" & sImageName & "' border='0' width=16 height=16> " & Server.HtmlEncode(sProcName) & "</a></td>")
      Response.Write("<td align=center>" & sCreateDate & "</td>")
      Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
      Response.Write("</tr>" & vbCrLf)
      If sClass = "" Then
        sClass = " class=Shade"
      Else
        sClass = ""
      End If
    Next
    Response.Write("</table>")
    dvTable.Dispose()
    dTable.Dispose()
  End Sub

  Private Sub GetTable_ORA()
    Dim dvTable As DataView
    Dim dbm As New DbManager(Application)
    ' The trimmed db value is the Oracle owner whose functions are listed.
    Dim sDb As String = Trim(Request.QueryString("db") & "")
    Dim dTable As DataTable
    Dim sClass, sSql As String
    Dim i As Long
    Dim sProcName, sCreateDate, sImageName As String
    ' Only FUNCTION objects owned by the db value are selected; the owner passes through
    ' dbm.PadQuotes because it is embedded in a quoted SQL literal.
    sSql = "select OBJECT_NAME, CREATED" & _
        " from dba_objects where object_type = 'FUNCTION' and owner = '" & dbm.PadQuotes(sDb) & "'"
    dTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
    If dTable.Rows.Count = 0 Then
      Exit Sub
    End If
    Response.Write("<table border=1 cellspacing=1 width='100%'>")
    Response.Write("<tr>")
    Response.Write("<th>Function Name</th>")
    Response.Write("<th>Create Date</th>" & vbCrLf)
    Response.Write("<th>Delete</th>" & vbCrLf)
    Response.Write("</tr>" & vbCrLf)
    sClass = ""
    dvTable = New DataView(dTable)
    ' Sorting happens in the DataView, so i follows OBJECT_NAME order rather than query order, and
    ' the row ids follow that order too.
    dvTable.Sort = "OBJECT_NAME"
    For i = 0 To dvTable.Count - 1
      sProcName = dvTable(CInt(i))("OBJECT_NAME") & ""
      sCreateDate = dvTable(CInt(i))("CREATED") & ""
      sImageName = "Function.gif"
      Response.Write("<tr " & sClass & ">")
      ' The link carries the trimmed owner sDb rather than sDatabaseName, and the function name
      ' stays unqualified.
      Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=f&connectionId=" & Server.HtmlEncode(Server.UrlEncode(sConnectionId)) & "&db=" & Server.HtmlEncode(Server.UrlEncode(sDb)) & "&sp=" & Server.HtmlEncode(Server.UrlEncode(sProcName)) & "'><img src='../images/" & sImageName & "' border='0' width=16 height=16> " & Server.HtmlEncode(sProcName) & "</a></td>")
      Response.Write("<td align=center>" & sCreateDate & "</td>")
      Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")

      Response.Write("</tr>" & vbCrLf)
      If sClass = "" Then
        sClass = " class=Shade"
      Else
        sClass = ""
      End If
    Next
    Response.Write("</table>")
    dvTable.Dispose()
    dTable.Dispose()
  End Sub

  Private Sub GetTable_MySql()
    Dim dvTable As DataView
    Dim dbm As New DbManager(Application)
    Dim sDb As String = Trim(Request.QueryString("db") & "")
    Dim dTable As DataTable
    Dim sClass, sSql As String
    Dim i As Long
    Dim sProcName, sCreateDate, sModifiedDate As String
    ' SHOW FUNCTION STATUS is not limited to one database, so rows are filtered by their Db column
    ' in the loop instead of in SQL.
    sSql = "SHOW FUNCTION STATUS"
    dTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
    If dTable.Rows.Count = 0 Then
      Exit Sub
    End If
    Response.Write("<table border=1 cellspacing=1 width='100%'>")
    Response.Write("<tr>")
    Response.Write("<th>Function Name</th>")
    Response.Write("<th>Create Date</th>")
    ' This engine adds a Modified Date column, so its header has four cells instead of three.
    Response.Write("<th>Modified Date</th>" & vbCrLf)
    Response.Write("<th>Delete</th>" & vbCrLf)
    Response.Write("</tr>" & vbCrLf)
    sClass = ""
    dvTable = New DataView(dTable)
    dvTable.Sort = "name"
    For i = 0 To dvTable.Count - 1
      ' Rows from other databases are skipped, so i can jump. For example, if sorted rows 0 and 2
      ' belong to sDb, their ids are dtName0 and dtName2. Shading toggles only on written rows, so
      ' those two rows still alternate.
      If dvTable(CInt(i))("Db") & "" = sDb Then
        sProcName = dvTable(CInt(i))("name") & ""
        sCreateDate = dvTable(CInt(i))("created") & ""
        sModifiedDate = dvTable(CInt(i))("modified") & ""
        Response.Write("<tr " & sClass & ">")
        Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=f&connectionId=" & Server.HtmlEncode(Server.UrlEncode(sConnectionId)) & "&db=" & Server.HtmlEncode(Server.UrlEncode(sDb)) & "&sp=" & Server.HtmlEncode(Server.UrlEncode(sProcName)) & "'><img src='../images/Function.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sProcName) & "</a></td>")
        Response.Write("<td align=center>" & sCreateDate & "</td>")
        Response.Write("<td align=center>" & sModifiedDate & "</td>")
        Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
        Response.Write("</tr>" & vbCrLf)
        If sClass = "" Then
          sClass = " class=Shade"
        Else
          sClass = ""
        End If
      End If
    Next
    Response.Write("</table>")
    dvTable.Dispose()
    dTable.Dispose()
  End Sub

  Private Sub GetTable_SqlServer()
    Dim dvTable As DataView
    Dim dbm As New DbManager(Application)
    Dim dTable As DataTable
    Dim sSql, sClass, sCreateDate, sProcName, sFnName, sFnSchemaName, sSchemaField As String
    Dim i As Long
    ' SQL2000 resolves the owner with USER_NAME(uid); every other SQL engine code uses
    ' schema_name(uid). Both are aliased ROUTINE_SCHEMA so the loop reads one column name.
    sSchemaField = "schema_name"
    If sDbName = "SQL2000" Then
      sSchemaField = "USER_NAME"
    End If
    ' Types FN and TF select scalar and table-valued functions from dbo.sysobjects; the TF type
    ' later picks the table-function icon.
    sSql = "Select name, type, " + sSchemaField + "(uid) as ROUTINE_SCHEMA, crdate from dbo.sysobjects" & _
                " where type in ('FN', 'TF')"
    dTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
    If dTable.Rows.Count = 0 Then
      Exit Sub
    End If
    Response.Write("<table border=1 cellspacing=1 width='100%'>")
    Response.Write("<tr>")
    Response.Write("<th>Function Name</th>")
    Response.Write("<th>Owner</th>")
    Response.Write("<th>Create Date</th>" & vbCrLf)
    Response.Write("<th>Delete</th>" & vbCrLf)
    Response.Write("</tr>" & vbCrLf)
    sClass = ""
    Dim sDb As String = Trim(Request.QueryString("db") & "")
    dvTable = New DataView(dTable)
    ' Sorting by name first and then schema keeps same-named functions from different schemas next
    ' to each other.
    dvTable.Sort = "name, ROUTINE_SCHEMA"
    For i = 0 To dvTable.Count - 1
      sFnName = dvTable(CInt(i))("name") & ""
      sFnSchemaName = dvTable(CInt(i))("ROUTINE_SCHEMA") & ""
      sCreateDate = dvTable(CInt(i))("crdate") & ""
      ' The link gets schema and name; for example, dbo and fnX give dbo.fnX. The cell shows only
      ' fnX, and the schema goes in the Owner column.
      sProcName = sFnSchemaName + "." + sFnName
      Dim sType As String = dvTable(CInt(i))("type") & ""
      Dim sImageName As String = IIf(sType = "TF", "TableFunction.gif", "Function.gif")
      Response.Write("<tr " & sClass & ">")
      Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=f&connectionId=" & Server.HtmlEncode(Server.UrlEncode(sConnectionId)) & "&db=" & Server.HtmlEncode(Server.UrlEncode(sDb)) & "&sp=" & Server.HtmlEncode(Server.UrlEncode(sProcName)) & "'><img src='../images/" & sImageName & "' border='0' width=16 height=16> " & Server.HtmlEncode(sFnName) & "</a></td>")
      Response.Write("<td>" & Server.HtmlEncode(sFnSchemaName) & "</td>")
      Response.Write("<td align=center>" & sCreateDate & "</td>")
      Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")

      Response.Write("</tr>" & vbCrLf)
      If sClass = "" Then
        sClass = " class=Shade"
      Else
        sClass = ""
      End If
    Next
    Response.Write("</table>")
    dvTable.Dispose()
    dTable.Dispose()
  End Sub

End Class
