' Shows the details of one index, named by the index query value, as HTML written directly to the
' response. Page_Load copies db, connectionId and table into the shared fields before preparing
' the connection. GetTable checks the id and database and picks an engine method from sDbName. The
' MySQL, DB2 and Oracle methods build SQL and hand it to GetSimpleTable or GetOneRowTable, the Jet
' method walks an ADOX catalog, and the SQL Server method reads sp_helpindex row by row.
Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient

Public Class viewIndex
  Inherits DbAdminBase


  ''' <summary>
  ''' sTableName is also set here because the MySQL, Jet and SQL Server paths filter by it.
  ''' </summary>
  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    RestoreSession(False, True)
    sDatabaseName = Request.QueryString("db")
    sConnectionId = Request.QueryString("connectionId")
    sTableName = Request.QueryString("table")
    SetConnection()
    UpdateConnectionStringDb()
  End Sub

  Sub GetTable()
    If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Then
      Exit Sub
    End If
    ' Same dispatch as the function list, with an added JET branch; unknown engine codes write
    ' nothing.
    If Left(sDbName, 3) = "SQL" Then
      GetTable_SqlServer()
    ElseIf sDbName = "JET" Then
      GetTable_JET()
    ElseIf sDbName = "DB2" Then
      GetTable_DB2()
    ElseIf sDbName = "ORA" Then
      GetTable_ORA()
    ElseIf sDbName = "MySql" Then
      GetTable_MySql()
    End If
  End Sub

  Private Sub GetTable_MySql()
    Dim dbm As New DbManager(Application)
    Dim sIndexName As String = Request.QueryString("index")
    Dim sDetailSql As String = ""
    ' STATISTICS holds one row per index column, so a two-column index returns two rows told apart
    ' by SEQ_IN_INDEX.
    sDetailSql = "SELECT TABLE_SCHEMA, TABLE_NAME, NON_UNIQUE, INDEX_SCHEMA, INDEX_NAME, SEQ_IN_INDEX, COLUMN_NAME, COLLATION, CARDINALITY " & _
            " FROM information_schema.STATISTICS WHERE TABLE_NAME = '" & dbm.PadQuotes(sTableName) & "'"
    ' The schema filter is added only when a database name is present; every embedded value passes
    ' through PadQuotes since it sits inside a quoted literal.
    If sDatabaseName <> "" Then
      sDetailSql += " AND TABLE_SCHEMA = '" & dbm.PadQuotes(sDatabaseName) & "'"
    End If
    sDetailSql += " AND INDEX_NAME = '" & dbm.PadQuotes(sIndexName) & "'"
    Response.Write(GetSimpleTable(sDetailSql))
  End Sub

  Private Sub GetTable_JET()
    Dim sIndexName As String = Request.QueryString("index")
    Dim cn, cat, t, i, c As Object
    Dim tblName, idxName, sKeys As String
    ' These are late-bound COM objects, allowed by Option Strict Off. The catalog reads schema
    ' through the connection assigned to ActiveConnection, so that connection is opened first.
    cn = CreateObject("ADODB.Connection")
    cat = CreateObject("ADOX.Catalog")

    cn.Open(sConnectionString)
    cat.ActiveConnection = cn

    Response.Write("<table border=0 cellspacing=1>" & vbCrLf)

    ' Every table and every index is scanned with exact name comparison. Only a match writes rows,
    ' so with no match the output is an empty table.
    For Each t In cat.Tables
      tblName = t.Name
      If tblName = sTableName Then
        For Each i In t.Indexes
          idxName = i.Name
          If idxName = sIndexName Then
            sKeys = ""
            For Each c In i.Columns
              ' Key columns are joined with commas; for example, columns A then B give A,B.
              If sKeys <> "" Then sKeys = sKeys & ","
              sKeys = sKeys + c.Name
            Next
            Response.Write("<tr><th align=left>Index Name</th><td>" & Server.HtmlEncode(sIndexName) & "</td></tr>" & vbCrLf)
            Response.Write("<tr><th align=left>Table Name</th><td>" & Server.HtmlEncode(sTableName) & "</td></tr>" & vbCrLf)
            Response.Write("<tr><th align=left>Keys</th><td>" & Server.HtmlEncode(sKeys) & "</td></tr>" & vbCrLf)
            Response.Write("<tr><th align=left>Clustered</th><td>" & i.Clustered & "</td></tr>" & vbCrLf)
            Response.Write("<tr><th align=left>Unique</th><td>" & i.Unique & "</td></tr>" & vbCrLf)
            Response.Write("<tr><th align=left>Primary Key</th><td>" & i.PrimaryKey & "</td></tr>" & vbCrLf)
            Response.Write("<tr><th align=left>Index Nulls</th><td>" & GetIndexNulls(i.IndexNulls) & "</td></tr>" & vbCrLf)
          End If
        Next
      End If
    Next
    Response.Write("</table>" & vbCrLf)
  End Sub

  ''' <summary>
  ''' Maps the ADOX IndexNulls values 0, 1, 2 and 4 to labels; any other value gives an empty
  ''' string.
  ''' </summary>
  Private Function GetIndexNulls(ByVal i As Integer) As String
    If i = 0 Then
      Return "Allow"
    ElseIf i = 1 Then
      Return "Disallow "
    ElseIf i = 2 Then
      Return "Ignore "
    ElseIf i = 4 Then
      Return "IgnoreAny"
    End If
    Return ""
  End Function

  Private Sub GetTable_DB2()
    Dim dbm As New DbManager(Application)
    Dim sIndexName As String = Request.QueryString("index")
    Dim sDetailSql As String = ""
    ' The index value is expected schema-qualified, for example S.IX1, because it is matched
    ' against INDSCHEMA, a dot and INDNAME joined together.
    sDetailSql = "select * from SYSCAT.INDEXES " & _
        " WHERE concat(concat(INDSCHEMA,'.'), INDNAME) = '" & dbm.PadQuotes(sIndexName) & "'"
    Response.Write(GetOneRowTable(sDetailSql))
  End Sub

  Private Sub GetTable_ORA()
    Dim dbm As New DbManager(Application)
    Dim sIndexName As String = Request.QueryString("index")
    Dim sDetailSql As String = ""
    ' A row matches only when both the owner-qualified name and the bare INDEX_NAME equal the
    ' index value. The column query below reuses the same condition on ALL_IND_COLUMNS.
    sDetailSql = "select * from ALL_INDEXES " & _
        " WHERE concat(concat(TABLE_OWNER,'.'), INDEX_NAME) = '" & dbm.PadQuotes(sIndexName) & "' AND INDEX_NAME = '" & dbm.PadQuotes(sIndexName) & "'"
    Response.Write(GetOneRowTable(sDetailSql))
    Response.Write("<br>")
    sDetailSql = "select COLUMN_NAME, COLUMN_POSITION, COLUMN_LENGTH, CHAR_LENGTH, DESCEND from ALL_IND_COLUMNS " & _
        " WHERE concat(concat(TABLE_OWNER,'.'), INDEX_NAME) = '" & dbm.PadQuotes(sIndexName) & "' AND INDEX_NAME = '" & dbm.PadQuotes(sIndexName) & "'"
    Response.Write(GetSimpleTable(sDetailSql))
  End Sub

  Private Sub GetTable_SqlServer()
    Dim dr As New GenericDataReader(Application)
    Dim dbm As New DbManager(Application)
    Dim sIndexName As String = Request.QueryString("index")
    Dim sIndexKeys As String
    Dim sIndexDescription As String
    Dim sCurIndexName As String
    ' sp_helpindex returns one row per index of the table; the table name goes through PadQuotes
    ' because it sits inside a quoted literal.
    dr.SetCommonDataReader("EXEC sp_helpindex '" & dbm.PadQuotes(sTableName) _
        & "'", sConnectionString, iConnectionType)
    While (dr.Read())
      sCurIndexName = dr.GetValue(dr.GetOrdinal("index_name"))
      sIndexKeys = dr.GetValue(dr.GetOrdinal("index_keys"))
      sIndexDescription = dr.GetValue(dr.GetOrdinal("index_description"))
      ' Both names are trimmed before comparing. Each matching row writes its own table, and no
      ' match writes nothing.
      If Trim(sCurIndexName) = Trim(sIndexName) Then
        Response.Write("<table border=1 cellspacing=1>" & vbCrLf)
        Response.Write("<tr><th>Table Name</th><td>" & Server.HtmlEncode(sTableName) & "</td></tr>" & vbCrLf)
        Response.Write("<tr><th>Index Name</th><td>" & Server.HtmlEncode(sCurIndexName) & "</td></tr>" & vbCrLf)
        Response.Write("<tr><th>Keys</th><td>" & Server.HtmlEncode(sIndexKeys) & "</td></tr>" & vbCrLf)
        Response.Write("<tr><th>Description</th><td>" & Server.HtmlEncode(sIndexDescription) & "</td></tr>" & vbCrLf)
        Response.Write("</table>" & vbCrLf)

      End If
    End While
    dr.Close()

  End Sub


End Class
