Imports System.Data.OleDb
Imports System.Data.Common

''' <summary>
''' Lists the stored procedures of one database as an HTML table. Each name links to
''' viewProcedure.aspx, and each row has a delete icon indexed by its position.
''' </summary>
Public Class viewSPs
    Inherits DbAdminBase

    ''' <summary>
    ''' Fills the inherited database and connection id from the query string before calling
    ''' SetConnection and UpdateConnectionStringDb. The GetTable variants later read sDbName,
    ''' sConnectionString and iConnectionType, which this class never assigns.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    ''' <summary>
    ''' Nothing is written when the connection id or database is blank, or when sDbName matches none
    ''' of the four dialects. Left(sDbName, 3) routes every name starting with "SQL" to the SQL
    ''' Server variant.
    ''' </summary>
    Sub GetTable()
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Then
            Exit Sub
        End If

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
        Dim dtvData As DataView
        Dim oDbManager As DbManager
        Dim dtData As Data.DataTable
        Dim sClass, sql As String
        Dim iCounter As Long

        Dim sSchema, sFullName As String

        ' The NOT IN list drops the system schemas, so only user procedures appear, ordered by
        ' schema and then name.
        sql = "select PROCSCHEMA, PROCNAME from SYSCAT.PROCEDURES " & _
            " where NOT PROCSCHEMA IN ('SYSCAT', 'SYSIBM', 'SYSIBMADM', 'SYSSTAT', 'SYSTOOLS','SYSPROC','SYSFUN') " & _
            " ORDER BY PROCSCHEMA, PROCNAME"

        oDbManager = New DbManager(Application)
        dtData = oDbManager.GetTable(sql, sConnectionString, iConnectionType)

        If dtData.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Procedure Name</th>")
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        sClass = ""
        dtvData = New DataView(dtData)
        For iCounter = 0 To dtvData.Count - 1

            sSchema = dtvData(iCounter)("PROCSCHEMA") & ""

            ' The schema is trimmed before joining, so a schema MYAPP and procedure LOADDATA give
            ' the name and link value 'MYAPP.LOADDATA'.
            sFullName = Trim(sSchema) & "." & dtvData(iCounter)("PROCNAME") & ""

            Response.Write("<tr " & sClass & ">")
            ' Query values are URL-encoded for the link. Unlike the other variants, the displayed
            ' name here is written without HtmlEncode.
            Response.Write("<td id='dtName" & iCounter & "'><a href='viewProcedure.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDatabaseName) & "&sp=" & Server.UrlEncode(sFullName) & "'><img src='../images/data_scroll.gif' border='0' width=16 height=16> " & sFullName & "</a></td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCounter & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            ' Toggles the shading attribute after each written row, so rows 0, 2, 4 are plain and
            ' rows 1, 3 carry class=Shade.
            If sClass = "" Then
                sClass = " class=Shade"
            Else
                sClass = ""
            End If
        Next
        Response.Write("</table>")

        dtvData.Dispose()
        dtData.Dispose()
    End Sub
    Private Sub GetTable_MySql()
        Dim oDbManager As DbManager
        Dim dtvData As DataView
        Dim dtData As Data.DataTable
        Dim sClass, sql As String
        Dim iCounter As Long
        ' Read straight from the query string and trimmed, for matching against the Db column and
        ' for the link.
        Dim sDb As String = Trim(Request.QueryString("db") & "")

        ' mysql
        Dim sCreationDate, sModified, sName As String
        ' SHOW PROCEDURE STATUS returns the procedures of every database on the server, so the
        ' loop below filters by Db.
        sql = "SHOW PROCEDURE STATUS"
        oDbManager = New DbManager(Application)
        dtData = oDbManager.GetTable(sql, sConnectionString, iConnectionType)

        If dtData.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Procedure Name</th>")
        Response.Write("<th>Create Date</th>")
        Response.Write("<th>Modified Date</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        sClass = ""
        dtvData = New DataView(dtData)
        ' Sorting by name gives alphabetical rows across all databases before the filter runs.
        dtvData.Sort = "name"
        For iCounter = 0 To dtvData.Count - 1
            ' Only rows whose Db equals the requested database are written. iCounter still
            ' advances on skipped rows, so dtName ids and Delete indexes are view positions and
            ' can have gaps. If nothing matches, the header row is still written.
            If (dtvData(iCounter)("Db") & "") = sDb Then
                sName = dtvData(iCounter)("name") & ""
                sCreationDate = dtvData(iCounter)("created") & ""
                sModified = dtvData(iCounter)("modified") & ""

                Response.Write("<tr " & sClass & ">")
                Response.Write("<td id='dtName" & iCounter & "'><a href='viewProcedure.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&sp=" & Server.UrlEncode(sName) & "'><img src='../images/data_scroll.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sName) & "</a></td>")
                Response.Write("<td align=center>" & sCreationDate & "</td>")
                Response.Write("<td align=center>" & sModified & "</td>")
                Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCounter & ")' style='cursor:pointer'></td>")
                Response.Write("</tr>" & vbCrLf)

                If sClass = "" Then
                    sClass = " class=Shade"
                Else
                    sClass = ""
                End If
            End If
        Next
        Response.Write("</table>")

        dtvData.Dispose()
        dtData.Dispose()

    End Sub

    Private Sub GetTable_ORA()
        Dim oDbManager As DbManager
        Dim dtvData As DataView
        Dim dtData As Data.DataTable
        Dim sClass, sql As String
        Dim iCounter As Long
        Dim sDb As String = Trim(Request.QueryString("db") & "")

        Dim sName As String
        ' Rows with a null PROCEDURE_NAME describe the top-level object itself rather than a
        ' subprogram inside it, so each object is listed once. The {0} placeholder receives the
        ' owner.
        sql = "select OBJECT_NAME from all_procedures " & _
            " where PROCEDURE_NAME IS NULL AND owner = '{0}' ORDER BY OBJECT_NAME"
        oDbManager = New DbManager(Application)
        ' The db value passes through PadColumnName for this dialect and then has single quotes
        ' doubled before it is formatted into the owner literal.
        sql = String.Format(sql, Replace(oDbManager.PadColumnName(sDb, sDbName, False), "'", "''"))
        dtData = oDbManager.GetTable(sql, sConnectionString, iConnectionType)

        If dtData.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Procedure Name</th>")
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        sClass = ""
        dtvData = New DataView(dtData)
        dtvData.Sort = "OBJECT_NAME"
        For iCounter = 0 To dtvData.Count - 1
            sName = dtvData(iCounter)("OBJECT_NAME") & ""

            Response.Write("<tr " & sClass & ">")
            Response.Write("<td id='dtName" & iCounter & "'><a href='viewProcedure.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&sp=" & Server.UrlEncode(sName) & "'><img src='../images/data_scroll.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sName) & "</a></td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCounter & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            If sClass = "" Then
                sClass = " class=Shade"
            Else
                sClass = ""
            End If
        Next
        Response.Write("</table>")

        dtvData.Dispose()
        dtData.Dispose()

    End Sub

    Private Sub GetTable_SqlServer()
        Dim oDbManager As DbManager
        Dim dtvData As DataView
        Dim dtData As Data.DataTable
        Dim sClass, sql As String
        Dim iCounter As Long

        ' sql 2000
        Dim sName, sRoutineSchema As String
        ' SQL2000 resolves the owner with USER_NAME(uid), while other SQL Server names use
        ' schema_name(uid). Both results are aliased ROUTINE_SCHEMA so the loop reads one column.
        Dim sSchemaField As String = "schema_name"
        If sDbName = "SQL2000" Then
            sSchemaField = "USER_NAME"
        End If

        ' sysobjects rows of type 'P' with category 0 are taken; crdate supplies the Create Date
        ' column.
        sql = "Select name, " & sSchemaField & "(uid) as ROUTINE_SCHEMA, crdate from dbo.sysobjects where type = 'P' and category = 0"

        oDbManager = New DbManager(Application)
        dtData = oDbManager.GetTable(sql, sConnectionString, iConnectionType)

        If dtData.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>Procedure Name</th>")
        Response.Write("<th>Owner</th>")
        Response.Write("<th>Create Date</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        sClass = ""
        Dim sDb As String = Trim(Request.QueryString("db") & "")
        Dim sCreateDate As String
        dtvData = New DataView(dtData)
        ' Sorting by name and then schema keeps same-named procedures from different schemas next
        ' to each other.
        dtvData.Sort = "name, ROUTINE_SCHEMA"
        For iCounter = 0 To dtvData.Count - 1
            sName = dtvData(iCounter)("name") & ""
            sRoutineSchema = dtvData(iCounter)("ROUTINE_SCHEMA") & ""
            sCreateDate = dtvData(iCounter)("crdate") & ""
            ' The link passes the schema-qualified name, e.g. 'dbo.GetOrders', while the first
            ' cell shows only 'GetOrders' and the schema goes in the Owner column.
            Dim sFullProcName As String = sRoutineSchema & "." & sName
            Response.Write("<tr " & sClass & ">")
            Response.Write("<td id='dtName" & iCounter & "'><a href='viewProcedure.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&sp=" & Server.UrlEncode(sFullProcName) & "'><img src='../images/data_scroll.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sName) & "</a></td>")
            Response.Write("<td>" & Server.HtmlEncode(sRoutineSchema) & "</td>")
            Response.Write("<td align=center>" & sCreateDate & "</td>")
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & iCounter & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)

            If sClass = "" Then
                sClass = " class=Shade"
            Else
                sClass = ""
            End If
        Next
        Response.Write("</table>")

        dtvData.Dispose()
        dtData.Dispose()
    End Sub

End Class
