Imports System.Text

Public Class addFK
    Inherits DbAdminBase

    ''' <summary>
    ''' Page_Load copies the db, connectionId and table query values into the base-class fields
    ''' before SetConnection and UpdateConnectionStringDb run. When both a table and getKeyCols=1
    ''' are present, the request is answered with column XML instead of the page.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)

        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        sTableName = Request.QueryString("table")
        SetConnection()
        UpdateConnectionStringDb()
        ' Both conditions are evaluated, because VB's And does not short-circuit. Only the
        ' combination of a non-empty table and getKeyCols=1 switches the response to XML.
        If Request.QueryString("table") <> "" And Request.QueryString("getKeyCols") = "1" Then
            Response.ContentType = "text/xml"

            Response.Write(EncloseTag("root", GetColumnXml(Request.QueryString("table"))))
            ' Ending the response here keeps the page markup from being appended after the closing
            ' root tag.
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' GetTableSelect builds option markup for every table. The DB2 and Oracle queries alias their
    ''' catalog columns to TABLE_SCHEMA and TABLE_NAME, so the sort and loop below work the same for
    ''' every branch. Other database types use GetSchemaTable with views turned off.
    ''' </summary>
    Protected Function GetTableSelect() As String
        Dim strSelect As New StringBuilder
        Dim sFullName As String
        Dim sValue As String
        Dim ex As Exception
        Dim iLoop As Long
        Dim sTempSchema As String
        Dim sTempTable As String
        Dim db As DbManager = New DbManager(Application)
        Dim objDt As DataTable
        Dim objDv As DataView
        Dim sSQL As String = ""

        Try
            If sDbName = "DB2" Then
                sSQL = "SELECT TABSCHEMA AS TABLE_SCHEMA, TABNAME AS TABLE_NAME FROM SYSCAT.TABLES WHERE TABSCHEMA NOT LIKE 'SYS%' AND TYPE = 'T'"
                objDt = db.GetTable(sSQL, sConnectionString, iConnectionType)
            ElseIf sDbName = "ORA" Then
                sSQL = "SELECT OWNER AS TABLE_SCHEMA, TABLE_NAME FROM ALL_TABLES"
                objDt = db.GetTable(sSQL, sConnectionString, iConnectionType)
            Else
                db.bShowViews = False
                objDt = db.GetSchemaTable(sConnectionString, iConnectionType, "")
            End If
        Catch ex
            ' On failure, the error text is returned in place of option markup, so the page
            ' renders that text where the options would go.
            Return Err.Description
        End Try

        ' For Oracle, the db query value becomes the schema filter, so only that owner's tables
        ' are listed.
        If sDbName = "ORA" AndAlso Request.QueryString("db") <> "" Then
            sSchemaName = Request.QueryString("db")
        End If
        objDv = New DataView(objDt)
        ' Sorting by schema and then by table keeps the options grouped by schema.
        objDv.Sort = "TABLE_SCHEMA, TABLE_NAME"
        For iLoop = 0 To objDv.Count - 1
            sTempSchema = objDv(iLoop).Item("TABLE_SCHEMA") & ""
            sTempTable = objDv(iLoop).Item("TABLE_NAME") & ""

            ' An empty schema filter lets every schema through.
            If sSchemaName = "" Or sSchemaName = sTempSchema Then
                ' An empty or dbo schema shows the bare table name. For example, dbo and Orders
                ' give Orders, while sales and Orders give sales.Orders.
                If sTempSchema = "" Or sTempSchema = "dbo" Then
                    sFullName = sTempTable
                Else
                    sFullName = sTempSchema & "." & sTempTable
                End If

                ' When a schema filter is active, the value is just the table name, because the
                ' schema is already implied.
                If sSchemaName = "" Then
                    sValue = sFullName
                Else
                    sValue = sTempTable
                End If
                strSelect.Append("<option value=""" & sValue & """>" & sValue & "</option>" & vbCrLf)
            End If
        Next

        Return strSelect.ToString

    End Function

    ''' <summary>
    ''' GetColumnSelect lists the current table's columns as option markup. It reads the ColumnName
    ''' of each row returned for a query that fetches no data.
    ''' </summary>
    Protected Function GetColumnSelect() As String
        Dim strSelect As StringBuilder
        Dim sValue As String
        Dim iLoop As Integer
        Dim db As DbManager
        Dim sSQL As String
        Dim objDr As DataRowCollection

        ' An unqualified Oracle table is prefixed with the db value. For example, HR and EMP give
        ' HR.EMP. This rewrites the shared sTableName field itself.
        If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 AndAlso sDatabaseName <> "" Then
            sTableName = sDatabaseName & "." & sTableName
        End If
        db = New DbManager(Application)
        strSelect = New StringBuilder

        ' The where 0=1 clause matches no rows, so only the result's column structure comes back.
        sSQL = "select * from " & db.PadColumnName(sTableName, sDbName, True) & " where 0=1"

        objDr = db.GetDataRowCollection(sSQL, sConnectionString, iConnectionType)
        For iLoop = 0 To objDr.Count - 1
            sValue = objDr(iLoop).Item("ColumnName")
            ' Oracle's rowid column is skipped by the empty Then branch.
            If LCase(sValue) = "rowid" And UCase(sDbName) = "ORA" Then
            Else
                strSelect.Append("<option value=""" & sValue & """>" & sValue & "</option>" & vbCrLf)
            End If
        Next

        Return strSelect.ToString
    End Function

    ''' <summary>
    ''' GetColumnXml emits one column element per column, holding name, size, nullability, key,
    ''' auto-increment and type. The Boolean values are written as 1 or 0. The parameter hides the
    ''' sTableName field, so the prefixing below is local.
    ''' </summary>
    Private Function GetColumnXml(ByVal sTableName As String) As String
        Dim sSQL As String
        Dim iLoop As Integer
        Dim db As DbManager
        Dim objDr As DataRowCollection
        Dim sXmlColumns As String
        Dim sColumnName As String
        Dim sDataType As String
        Dim bNull As Boolean
        Dim bKey As Boolean
        Dim bAuto As Boolean
        Dim sSize As String
        Dim oraKeys As New Hashtable

        ' Oracle key columns are fetched only for an unqualified name with a db value. Otherwise
        ' oraKeys stays empty and IsKey comes solely from the metadata.
        If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 AndAlso sDatabaseName <> "" Then
            sTableName = sDatabaseName & "." & sTableName
            oraKeys = GetTableKeyColumnsOra()
        End If
        db = New DbManager(Application)

        sXmlColumns = ""
        sSQL = "select * from " & db.PadColumnName(sTableName, sDbName, True) & " where 0=1"

        db.bKeyInfo = True
        objDr = db.GetDataRowCollection(sSQL, sConnectionString, iConnectionType)

        For iLoop = 0 To objDr.Count - 1
            sColumnName = objDr(iLoop).Item("ColumnName")
            sDataType = db.GetDataType(objDr(iLoop).Item("DATATYPE").FullName)
            bNull = objDr(iLoop).Item("AllowDBNull")
            sSize = objDr(iLoop).Item("ColumnSize")
            bKey = objDr(iLoop).Item("IsKey")
            ' The Oracle map can mark a column as a key when its entry equals 1, but it never
            ' clears a key the metadata reported.
            If sDbName = "ORA" AndAlso oraKeys.ContainsKey(sColumnName) AndAlso oraKeys(sColumnName) = 1 Then
                bKey = True
            End If
            bAuto = objDr(iLoop).Item("IsAutoIncrement")

            If LCase(sColumnName) = "rowid" And UCase(sDbName) = "ORA" Then

            Else
                ' A key column named ID of size 4 yields <column><Name>ID</Name>
                ' <ColumnSize>4</ColumnSize> <AllowDBNull>0</AllowDBNull> <IsKey>1</IsKey>
                ' followed by the remaining tags, then a line break.
                sXmlColumns &= EncloseTag("column", EncloseTag("Name", sColumnName) & " " & _
                            EncloseTag("ColumnSize", sSize) & " " & _
                            EncloseTag("AllowDBNull", IIf(bNull, 1, 0)) & " " & _
                            EncloseTag("IsKey", IIf(bKey, 1, 0)) & " " & _
                            EncloseTag("IsAutoIncrement", IIf(bAuto, 1, 0)) & " " & _
                            EncloseTag("Type", sDataType)) & vbCrLf
            End If
        Next

        Return sXmlColumns
    End Function

    ''' <summary>
    ''' The value is placed between the tags exactly as given.
    ''' </summary>
    Private Function EncloseTag(ByRef sName As String, ByVal sValue As String) As String
        Return "<" & sName & ">" & sValue & "</" & sName & ">"
    End Function

End Class
