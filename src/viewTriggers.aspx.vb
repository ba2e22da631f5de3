Imports System.Data

''' <summary>
''' Page class that writes an HTML table of database triggers, choosing the catalog query and
''' columns by the kind of database connected.
''' </summary>
Public Class viewTriggers
    Inherits DbAdminBase

    ''' <summary>
    ''' Handles the page's Load event.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)

        ' Both query-string values are stored before SetConnection and UpdateConnectionStringDb
        ' run; GetTable later returns early if either one is blank or only spaces.
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    ''' <summary>
    ''' Picks the database-specific writer from sDbName and writes HTML straight into the response.
    ''' Any value whose first three characters are "SQL" (for example "SQL2000") goes to the SQL
    ''' Server branch. A value matching none of the four branches writes nothing.
    ''' </summary>
    Public Sub GetTable()
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Then Exit Sub
        If Left(sDbName, 3) = "SQL" Then
            GetTable_SqlServer()
        ElseIf sDbName = "ORA" Then
            GetTable_ORA()
        ElseIf sDbName = "DB2" Then
            GetTable_DB2()
        ElseIf sDbName = "MySql" Then
            GetTable_MySql()
        End If
    End Sub

    ''' <summary>
    ''' Lists DB2 triggers from SYSCAT.TRIGGERS, leaving out schemas whose names begin with SYS. If
    ''' the query returns no rows, nothing is written, not even the header.
    ''' </summary>
    Private Sub GetTable_DB2()
        Dim dbm As New DbManager(Application)
        Dim sSql As String
        ' vbTab serves only as whitespace between keywords in the SQL text.
        sSql = "select TRIGNAME, TABSCHEMA, TABNAME, TRIGTIME, TRIGEVENT, GRANULARITY, VALID, CREATE_TIME from" & vbTab & "SYSCAT.TRIGGERS " & _
                " where" & vbTab & "TABSCHEMA NOT LIKE 'SYS%'"
        Dim dt As DataTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
        If (dt.Rows.Count = 0) Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Trigger Name</th>")
        Response.Write("<th>Schema</th>")
        Response.Write("<th>Table Name</th>")
        Response.Write("<th>Type</th>")
        Response.Write("<th>Event</th>" & vbCrLf)
        Response.Write("<th>Granularity</th>" & vbCrLf)
        Response.Write("<th>Valid</th>" & vbCrLf)
        Response.Write("<th>Created Time</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        Dim sClassName As String = ""
        Dim dv As DataView
        ' Rows keep the query's order because the view has no Sort set.
        dv = New DataView(dt)

        Dim i As Long
        Dim sOwner, sTriggerName, sTable, sType, sEvent, sGranularity, sValid, sCreatedTime As String
        ' The loop index i appears in both the name cell id (dtName0, dtName1, ...) and the
        ' Delete(i) call, so each row's delete icon and name cell share one number.
        For i = 0 To dv.Count - 1
            ' Appending "" turns a DBNull column value into an empty string.
            sOwner = dv(i).Item("TABSCHEMA") & ""
            sTriggerName = dv(i).Item("TRIGNAME") & ""
            sTable = dv(i).Item("TABNAME") & ""
            sType = dv(i).Item("TRIGTIME") & ""
            sEvent = dv(i).Item("TRIGEVENT") & ""
            sCreatedTime = dv(i).Item("CREATE_TIME") & ""
            sGranularity = dv(i).Item("GRANULARITY") & ""
            sValid = dv(i).Item("VALID") & ""

            Response.Write("<tr " & sClassName & ">")
            ' The link passes the trigger as schema.name, for example MYSCHEMA.TRG1. Link
            ' parameters are URL-encoded and the visible name is HTML-encoded.
            Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=t&connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&sp=" & Server.UrlEncode(sOwner & "." & sTriggerName) & "'><img src='../images/Trigger.gif' width=17 height=16 border=0> " & Server.HtmlEncode(sTriggerName) & "</a></td>")
            Response.Write("<td>" & Server.HtmlEncode(sOwner) & "</td>")
            Response.Write("<td>" & Server.HtmlEncode(sTable) & "</td>")

            Response.Write("<td>")
            ' Single-letter codes are turned into words. A code outside the listed cases leaves
            ' the cell empty.
            Select Case sType
                Case "A"
                    Response.Write("after event")
                Case "B"
                    Response.Write("before event")
                Case "I"
                    Response.Write("instead of event")
            End Select
            Response.Write("</td>")

            Response.Write("<td>")
            Select Case sEvent
                Case "I"
                    Response.Write("Insert")
                Case "D"
                    Response.Write("Delete")
                Case "U"
                    Response.Write("Update")
            End Select
            Response.Write("</td>")

            Response.Write("<td>")
            Select Case sGranularity
                Case "S"
                    Response.Write("Statement")
                Case "R"
                    Response.Write("Row")
            End Select
            Response.Write("</td>")

            Response.Write("<td>" & sValid & "</td>")
            Response.Write("<td>" & sCreatedTime & "</td>")

            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            ' Alternates the row class: the first row has none, the second gets class=Shade, the
            ' third none again, and so on.
            If sClassName = "" Then sClassName = " class=Shade" Else sClassName = ""
        Next

        Response.Write("</table>")
        dv.Dispose()
        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Lists Oracle triggers from dba_triggers for one owner, taken from the db query-string value.
    ''' </summary>
    Private Sub GetTable_ORA()
        Dim sOwner As String
        sOwner = Trim("" & Request.QueryString("db"))
        Dim dbm As New DbManager(Application)
        Dim sSql As String
        sSql = "select trigger_name, trigger_type, TRIGGERING_EVENT, table_name, status from" & vbTab & "dba_triggers " & _
                " where" & vbTab & "owner = '" & sOwner.Replace("'", "''") & "'"
        Dim dt As DataTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
        If (dt.Rows.Count = 0) Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Trigger Name</th>")
        Response.Write("<th>Table Name</th>")
        Response.Write("<th>Type</th>")
        Response.Write("<th>Event</th>" & vbCrLf)
        Response.Write("<th>Status</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        Dim sClassName As String = ""
        Dim dv As DataView
        dv = New DataView(dt)

        Dim i As Long
        Dim sTriggerName, sTable, sType, sEvent, sStatus As String
        ' Unlike DB2, type, event and status are written as the catalog returns them, with no
        ' code-to-word mapping.
        For i = 0 To dv.Count - 1
            sTriggerName = dv(i).Item("trigger_name") & ""
            sTable = dv(i).Item("table_name") & ""
            sType = dv(i).Item("trigger_type") & ""
            sEvent = dv(i).Item("TRIGGERING_EVENT") & ""
            sStatus = dv(i).Item("status") & ""

            Response.Write("<tr " & sClassName & ">")
            ' In this branch db carries the owner, and sp is the bare trigger name with no owner
            ' prefix.
            Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=t&connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sOwner) & "&sp=" & Server.UrlEncode(sTriggerName) & "'><img src='../images/Trigger.gif' width=17 height=16 border=0> " & Server.HtmlEncode(sTriggerName) & "</a></td>")
            Response.Write("<td>" & Server.HtmlEncode(sTable) & "</td>")
            Response.Write("<td>" & sType & "</td>")
            Response.Write("<td>" & sEvent & "</td>")
            Response.Write("<td>" & sStatus & "</td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            If sClassName = "" Then sClassName = " class=Shade" Else sClassName = ""
        Next

        Response.Write("</table>")
        dv.Dispose()
        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Lists MySQL triggers with SHOW TRIGGERS, which takes no filter here. sDb is used only to
    ''' build each row's link.
    ''' </summary>
    Private Sub GetTable_MySql()
        Dim sDb As String
        sDb = Trim("" & Request.QueryString("db"))
        Dim dbm As New DbManager(Application)
        Dim sSql As String
        sSql = "SHOW TRIGGERS"
        Dim dt As DataTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
        If (dt.Rows.Count = 0) Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Trigger Name</th>")
        Response.Write("<th>Table</th>")
        Response.Write("<th>Event</th>")
        Response.Write("<th>Timing</th>")
        Response.Write("<th>Create Date</th>")
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        Dim sClassName As String = ""
        Dim dv As DataView
        dv = New DataView(dt)
        ' Sorting by the Trigger column orders rows by trigger name. The index i therefore counts
        ' positions in the sorted view, not in the DataTable.
        dv.Sort = "Trigger"
        Dim i As Long
        Dim sTriggerName, sTable, sTiming, sEvent, sCreated As String
        For i = 0 To dv.Count - 1
            sTriggerName = dv(i).Item("Trigger") & ""
            sTable = dv(i).Item("Table") & ""
            sEvent = dv(i).Item("Event") & ""
            sTiming = dv(i).Item("Timing") & ""
            ' The column is read as "created", while the other columns use capitalised names.
            sCreated = dv(i).Item("created") & ""

            Response.Write("<tr " & sClassName & ">")
            Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=t&connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&sp=" & Server.UrlEncode(sTriggerName) & "'><img src='../images/Trigger.gif' width=17 height=16 border=0> " & Server.HtmlEncode(sTriggerName) & "</a></td>")
            Response.Write("<td align=center>" & Server.HtmlEncode(sTable) & "</td>")
            Response.Write("<td align=center>" & sEvent & "</td>")
            Response.Write("<td align=center>" & sTiming & "</td>")
            Response.Write("<td align=center>" & sCreated & "</td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            If sClassName = "" Then sClassName = " class=Shade" Else sClassName = ""
        Next

        Response.Write("</table>")
        dv.Dispose()
        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Lists SQL Server triggers by joining each trigger (xtype 'TR') in sysobjects to its parent
    ''' table through parent_obj.
    ''' </summary>
    Private Sub GetTable_SqlServer()
        Dim dbm As DbManager
        Dim sSql As String
        Dim sOwnerField As String = "schema_name"
        ' For SQL2000 the schema names come from USER_NAME; for every other SQL value they come
        ' from schema_name. Both are called with the uid columns.
        If sDbName = "SQL2000" Then sOwnerField = "USER_NAME"
        sSql = "select tb.Name as TableName, " & sOwnerField & "(tr.uid) as TRIGGER_SCHEMA, tr.name, tr.refdate as CreatedDate, " & sOwnerField & "(tb.uid) as TABLE_SCHEMA" & _
               " from sysobjects tr " & _
               " INNER JOIN sysobjects tb ON tr.parent_obj = tb.id" & _
               " where tr.xtype = 'TR'" & _
               " order by 1,2,3"
        dbm = New DbManager(Application)
        Dim dt As DataTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
        If (dt.Rows.Count = 0) Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Trigger Name</th>")
        Response.Write("<th>Table Name</th>")
        Response.Write("<th>Table Owner</th>")
        Response.Write("<th>Created Date</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        Dim sClassName As String = ""
        Dim sDb As String
        ' Trimmed db value passed unchanged in each row's link.
        sDb = Trim("" & Request.QueryString("db"))

        Dim i As Long
        Dim sOwner, sTriggerName, sTable, sOwnerTable, sCreatedDate, sTriggerFullName As String
        For i = 0 To dt.Rows.Count - 1
            sTriggerName = dt.Rows(i).Item("name") & ""
            sOwner = dt.Rows(i).Item("TRIGGER_SCHEMA") & ""
            sTable = dt.Rows(i).Item("TableName") & ""
            sOwnerTable = dt.Rows(i).Item("TABLE_SCHEMA") & ""
            sCreatedDate = dt.Rows(i).Item("CreatedDate") & ""

            ' The owner is prefixed only when present, for example dbo and trg1 give dbo.trg1. An
            ' empty owner leaves just trg1. The same value is used in the link and in the visible
            ' text.
            sTriggerFullName = sTriggerName
            If sOwner <> "" Then sTriggerFullName = sOwner & "." & sTriggerName
            Response.Write("<tr " & sClassName & ">")
            Response.Write("<td id='dtName" & i & "'><a href='viewProcedure.aspx?type=t&connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&sp=" & Server.UrlEncode(sTriggerFullName) & "'><img src='../images/Trigger.gif' width=17 height=16 border=0> " & Server.HtmlEncode(sTriggerFullName) & "</a></td>")
            Response.Write("<td>" & Server.HtmlEncode(sTable) & "</td>")
            Response.Write("<td>" & Server.HtmlEncode(sOwnerTable) & "</td>")
            Response.Write("<td align=center>" & sCreatedDate & "</td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            If sClassName = "" Then sClassName = " class=Shade" Else sClassName = ""
        Next

        Response.Write("</table>")
        ' Only the DataTable is disposed here, because no DataView was created.
        dt.Dispose()
    End Sub
End Class
