''' <summary>
''' Shows the check constraints of one table as an HTML table for the connection, database and table
''' named in the query string. GetTable picks a listing routine by the engine code in sDbName. The
''' SQL Server, DB2 and Oracle routines query the engine and pass matching rows to the shared
''' GetTable(DataRow()) renderer, which reads the constraint_name and constraint_keys columns. Jet
''' goes through DAO instead: it lists each field's validation rule and text, and after a form post
''' it can first set a rule with SetCheckConstraint. GetColumnSelect builds the column options for
''' that form.
''' </summary>
Public Class viewCheckConstraints
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        RestoreSession(False, False)
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        sTableName = Request.QueryString("table")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    Public Sub GetTable()
        ' Nothing is written if any of the three values is empty or only whitespace, or if sDbName
        ' matches none of the engine codes below.
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Or Trim(sTableName) = "" Then
            Exit Sub
        ElseIf (Left(sDbName, 3) = "SQL") Then
            'SQLServer
            GetTable_SqlServer()
        ElseIf (sDbName = "DB2") Then
            'DB2 
            GetTable_DB2()
        ElseIf (sDbName = "ORA") Then
            'Oracle
            GetTable_ORA()
        ElseIf (sDbName = "JET") Then
            'Jet/Access
            If (Request.Form("btnCreate") <> "" And Request.Form("selColumnName") <> "") Then
                ' The rule is saved before GetTable_JET runs, so the new rule appears in the same
                ' response. Both the button and a column choice must be posted.
                SetCheckConstraint(sTableName, Request.Form("selColumnName"), Request.Form("txtValidationRule"), Request.Form("txtValidationText"))
            End If
            GetTable_JET()
        End If
    End Sub

    Private Sub GetTable_DB2()
        Dim oDbMgr As DbManager
        Dim dt As DataTable
        Dim sSelect As String

        oDbMgr = New DbManager(Application)

        sSelect = "select " _
            & "CONSTNAME as constraint_name, " _
            & "TEXT as constraint_keys " _
            & " from SYSCAT.CHECKS where "
        ' A dotted name is compared with schema and table joined. For example, "ADMIN.ORDERS"
        ' gives TABSCHEMA || '.' || TABNAME = 'ADMIN.ORDERS', while "ORDERS" with db "ADMIN" gives
        ' TABNAME = 'ORDERS' AND TABSCHEMA = 'ADMIN'.
        If Not sTableName.IndexOf(".") = -1 Then
            sSelect = sSelect & " TABSCHEMA || '.' || TABNAME = '" + oDbMgr.PadQuotes(sTableName) + "'"
        Else
            sSelect = sSelect & " TABNAME = '" + oDbMgr.PadQuotes(sTableName) + "' AND TABSCHEMA = '" + oDbMgr.PadQuotes(sDatabaseName) + "'"
        End If
        ' The aliases constraint_name and constraint_keys match the column names that
        ' GetTable(DataRow()) reads.
        dt = oDbMgr.GetTable(sSelect, sConnectionString, iConnectionType)

        GetTable(dt.Select())
        dt.Dispose()
    End Sub

    Private Sub GetTable_ORA()
        Dim oDbMgr As DbManager
        Dim dt As DataTable
        Dim sSelect As String

        oDbMgr = New DbManager(Application)

        ' Only rows with constraint_type 'C' are check constraints in all_constraints.
        ' search_condition is renamed so that the shared renderer can read it.
        sSelect = "select " _
            & "constraint_name, " _
            & "search_condition as constraint_keys " _
            & "from all_constraints " _
            & "where constraint_type = 'C' AND "

        ' Uses the same schema rule as the DB2 query, with OWNER standing in for the schema. If
        ' GetColumnSelect has already run for Oracle, sTableName already holds the dot.
        If Not sTableName.IndexOf(".") = -1 Then
            sSelect = sSelect & " OWNER || '.' || TABLE_NAME = '" + oDbMgr.PadQuotes(sTableName) + "'"
        Else
            sSelect = sSelect & " TABLE_NAME = '" + oDbMgr.PadQuotes(sTableName) + "' AND OWNER = '" + oDbMgr.PadQuotes(sDatabaseName) + "'"
        End If

        dt = oDbMgr.GetTable(sSelect, sConnectionString, iConnectionType)

        GetTable(dt.Select())
        dt.Dispose()
    End Sub

    Private Sub GetTable_SqlServer()
        Dim oDbMgr As DbManager
        Dim dt As DataTable
        Dim sSQLTable As String
        Dim oDataRows As DataRow()

        oDbMgr = New DbManager(Application)
        ' The 'nomsg' argument to sp_helpconstraint keeps its extra message out, so the result
        ' read here is the constraint list.
        sSQLTable = "sp_helpconstraint " & oDbMgr.PadTableName(sTableName, sDbName) & ", 'nomsg'"
        dt = oDbMgr.GetTable(sSQLTable, sConnectionString, iConnectionType)
        If Not (dt Is Nothing) Then
            ' sp_helpconstraint lists every kind of constraint. Its constraint_type text for a
            ' check begins with "CHECK", so the LIKE filter keeps only those rows.
            oDataRows = dt.Select("constraint_type LIKE 'CHECK%'")
            GetTable(oDataRows)
            dt.Dispose()
        End If

    End Sub

    Private Sub GetTable(ByRef oDataRows As DataRow())
        Dim sClass As String
        Dim lCount As Long
        Dim sName As String
        Dim sExpression As String

        'Show Tables ---------------------------------------------------

        If oDataRows.Length = 0 Then
            ' With no rows, the table header is not written at all.
            Exit Sub
        End If

        sClass = ""

        Response.Write("<table border=1 cellspacing=1 width='100%'>")

        'Table Header
        Response.Write("<tr>")
        Response.Write("<th>Name</th>")
        Response.Write("<th>Expression</th>")
        Response.Write("<th></th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)

        For lCount = 0 To oDataRows.Length - 1
            ' Appending "" turns a DBNull value into an empty string before it is HTML-encoded.
            sName = oDataRows(lCount).Item("constraint_name") & ""  'Ensure Not Null
            sExpression = oDataRows(lCount).Item("constraint_keys") & ""  'Ensure Not Null

            Response.Write("<tr " & sClass & ">")
            Response.Write("<td id='dtName" & lCount & "'> <img src='../images/CheckConstraint.gif' border='0' width=16 height=17> " & Server.HtmlEncode(sName) & "</td>")
            Response.Write("<td align=center>" & Server.HtmlEncode(sExpression) & "</td>")
            ' The image passes the row index to a client-side Delete, and the same index forms the
            ' dtName id of the row's first cell.
            Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & lCount & ")' style='cursor:pointer'></td>")
            Response.Write("</tr>" & vbCrLf)
            ' The shading toggles after each row, so rows 0, 2 and 4 are plain and rows 1 and 3
            ' get class=Shade.
            If sClass = "" Then sClass = " class=Shade" Else sClass = ""
        Next
        Response.Write("</table>")
    End Sub

    Private Sub GetTable_JET()
        Dim dt As DataTable
        Dim sClass As String
        Dim lCount As Long
        Dim sColumnName As String
        Dim sValidationRule As String
        Dim sValidationText As String

        'Show Tables ---------------------------------------------------

        sClass = ""

        ' Jet rules come from DAO field properties rather than from a catalog query, so there is
        ' no Name or Expression column and no delete image.
        dt = GetCheckConstraintDataTable(sTableName)

        If dt.Rows.Count = 0 Then
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")

        'Table Header
        Response.Write("<tr>")
        Response.Write("<th>Column</th>")
        Response.Write("<th>Validation Rule</th>")
        Response.Write("<th>Validation Text</th>")
        Response.Write("</tr>" & vbCrLf)

        For lCount = 0 To dt.Rows.Count - 1
            sColumnName = dt.Rows(lCount).Item("ColumnName") & ""  'Ensure Not Null
            sValidationRule = dt.Rows(lCount).Item("ValidationRule") & ""  'Ensure Not Null
            sValidationText = dt.Rows(lCount).Item("ValidationText") & ""  'Ensure Not Null

            Response.Write("<tr " & sClass & ">")
            Response.Write("<td id='dtName" & lCount & "'> <img src='../images/CheckConstraint.gif' border='0' width=16 height=17> " & Server.HtmlEncode(sColumnName) & "</td>")
            Response.Write("<td align=center>" & Server.HtmlEncode(sValidationRule) & "</td>")
            Response.Write("<td align=center>" & Server.HtmlEncode(sValidationText) & "</td>")
            Response.Write("</tr>" & vbCrLf)
            If sClass = "" Then sClass = " class=Shade" Else sClass = ""
        Next
        Response.Write("</table>")


        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Builds an in-memory table with one row per field of the matching table that has a validation
    ''' rule.
    ''' </summary>
    Private Function GetCheckConstraintDataTable(ByVal sTableName As String) As DataTable

        'Get Table Schema
        Dim oPropDataTable As DataTable
        Dim oPropDataRow As DataRow

        oPropDataTable = New DataTable()

        oPropDataTable.Columns.Add(New DataColumn("ColumnName", Type.GetType("System.String")))
        oPropDataTable.Columns.Add(New DataColumn("ValidationRule", Type.GetType("System.String")))
        oPropDataTable.Columns.Add(New DataColumn("ValidationText", Type.GetType("System.String")))

        Dim DBEngine As Object
        Dim sSource As String
        Dim oDatabase As Object
        Dim oTableDef As Object
        Dim oProperty As Object

        DBEngine = GetDaoDBEngine()
        sSource = GetConnectionStringValue("Data Source")

        ' DBEngine(0) is the default DAO workspace. The database file is the Data Source value
        ' taken from the connection string.
        oDatabase = DBEngine(0).OpenDatabase(sSource)

        For Each oTableDef In oDatabase.TableDefs
            ' Table names match without regard to case or surrounding spaces, so " Orders" matches
            ' "orders". Every TableDef is scanned.
            If Trim(Microsoft.VisualBasic.LCase(oTableDef.Name)) = Trim(Microsoft.VisualBasic.LCase(sTableName)) Then
                For Each oProperty In oTableDef.Fields
                    ' Fields with an empty rule are skipped, so a table without rules gives zero
                    ' rows and GetTable_JET writes nothing.
                    If oProperty.ValidationRule <> "" Then
                        oPropDataRow = oPropDataTable.NewRow()
                        oPropDataRow("ColumnName") = oProperty.Name
                        oPropDataRow("ValidationRule") = oProperty.ValidationRule
                        oPropDataRow("ValidationText") = oProperty.ValidationText
                        oPropDataTable.Rows.Add(oPropDataRow)
                    End If
                Next
            End If
        Next

        ' The database is closed before returning because the DataTable holds copies of the
        ' property values.
        oDatabase.Close()

        Return oPropDataTable

    End Function

    ''' <summary>
    ''' Returns the first DAO engine that can be created, trying ProgID 120, then 36, then 35. Each
    ''' creation failure is caught by On Error Resume Next rather than raised.
    ''' </summary>
    Public Function GetDaoDBEngine()
        On Error Resume Next
        GetDaoDBEngine = CreateObject("DAO.DBEngine.120")
        If Err.Number <> 0 Then
            'DAO version >= 3.6
            Err.Clear()
            GetDaoDBEngine = CreateObject("DAO.DBEngine.36")
            If Err.Number <> 0 Then
                GetDaoDBEngine = CreateObject("DAO.DBEngine.35")
            End If
        End If
    End Function

    Private Sub SetCheckConstraint(ByVal sTableName As String, _
        ByVal sColumnName As String, _
        ByVal sValidationRule As String, _
        ByVal sValidationText As String)
        Dim DBEngine As Object
        Dim sSource As String
        Dim oDatabase As Object
        Dim oTableDef As Object
        Dim oFieldDef As Object

        DBEngine = GetDaoDBEngine()
        sSource = GetConnectionStringValue("Data Source")

        ' The lookup here uses the same case-insensitive, trimmed name match as
        ' GetCheckConstraintDataTable.
        oDatabase = DBEngine(0).OpenDatabase(sSource)

        Try
            For Each oTableDef In oDatabase.TableDefs
                If Trim(Microsoft.VisualBasic.LCase(oTableDef.Name)) = Trim(Microsoft.VisualBasic.LCase(sTableName)) Then
                    For Each oFieldDef In oTableDef.Fields
                        If Trim(Microsoft.VisualBasic.LCase(oFieldDef.Name)) = Trim(Microsoft.VisualBasic.LCase(sColumnName)) Then
                            ' The rule and text are set directly on the field of the stored table.
                            ' The first field that matches is the only one changed, because the
                            ' method exits straight after.
                            oFieldDef.ValidationRule = sValidationRule
                            oFieldDef.ValidationText = sValidationText
                            oDatabase.Close()
                            Exit Sub
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' A rule the engine rejects leaves the database closed, not locked.
            oDatabase.Close()
            Throw
        End Try

        ' This line is reached only when no table or field matched, and then nothing has been
        ' changed.
        oDatabase.Close()
    End Sub

    ''' <summary>
    ''' Returns one option element per column of the current table, for the column selector that
    ''' SetCheckConstraint's form values come from.
    ''' </summary>
    Public Function GetColumnSelect() As String
        Dim bAddSchema As Boolean

        bAddSchema = False
        If sDbName = "ORA" _
          AndAlso sTableName.IndexOf(".") = -1 _
          AndAlso sDatabaseName <> "" Then
            ' For Oracle, an unqualified name is given the schema from sDatabaseName, so "EMP"
            ' with db "HR" becomes "HR.EMP". This rewrites the page field itself, not a local
            ' copy.
            bAddSchema = True
        End If

        'Adjust Table Name
        If bAddSchema Then sTableName = sDatabaseName & "." & sTableName

        Dim oDbMgr As DbManager
        Dim oRows As DataRowCollection
        Dim sSelect As String

        oDbMgr = New DbManager(Application)

        GetColumnSelect = ""

        'Use the full table name - to support non-default schemas
        sSelect = "select * from " & oDbMgr.PadColumnName(sTableName, sDbName, True) & " where 0=1"
        ' "where 0=1" matches no data rows. Each row read below carries a ColumnName value
        ' describing one column of the result.
        oRows = oDbMgr.GetDataRowCollection(sSelect, sConnectionString, iConnectionType)

        Dim sColumn As String

        For x As Integer = 0 To oRows.Count - 1

            sColumn = oRows(x)("ColumnName")

            ' The test is case-insensitive on both the column name and the engine code, so ROWID
            ' is hidden only for Oracle.
            If LCase(sColumn) = "rowid" And UCase(sDbName) = "ORA" Then
                'Do not Show Hidden Oracle ROWID column
            Else
                ' The column name is HTML-encoded both in the value attribute and in the visible
                ' text.
                GetColumnSelect = GetColumnSelect & "<option value=""" & Server.HtmlEncode(sColumn) & """>" & Server.HtmlEncode(sColumn) & "</option>" & vbCrLf
            End If
        Next

    End Function

End Class
