''' <summary>
''' Two pages for working with database views. viewView restores the session and connection from the
''' connectionId query value, then SetViewSql fetches the definition of the named view into
''' sViewSql. It picks the query by sDbName: a name starting with SQL, MySql, DB2, ORA, or JET over
''' connection type 1. PadEditSql prepares that text for editing. viewViews renders every view as an
''' HTML table row linking to viewView.aspx. It passes on the same connectionId and db values, so
''' each link opens the definition page for that view.
''' </summary>
Public Class viewView
	Inherits DbAdminViewTable

	Protected sViewSql As String = ""
	Protected sError As String = ""

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' SetViewSql reads sDbName, sConnectionString and iConnectionType, so these connection
		' calls must run before it.
		Call RestoreSession(False, True)
		bEnableEdit = False
		sTableName = Request.QueryString("view")

		sConnectionId = Request.QueryString("connectionId")
		Call SetConnection()
		Call UpdateConnectionStringDb()

		' A failed fetch keeps its message in sError and may leave sViewSql partly built, but the
		' page still sets sFormattedTable.
		Try
			Call SetViewSql()
		Catch ex As Exception
			sError = ex.Message
		End Try

		Dim dbm As New DbManager(Application)
		sFormattedTable = dbm.PadColumnName(sTableName, sDbName, True)
	End Sub

	Private Sub SetViewSql()
		' With no view name in the query string, sViewSql stays "".
		If sTableName = "" Then Exit Sub
		sViewSql = ""
		Dim dr As New GenericDataReader(Application)
		Dim dbm As New DbManager(Application)

		Dim sSql As String = ""
		' sp_helptext returns the definition as several rows of text, which are joined in order;
		' single quotes are doubled to fit the N'' literal.
		If Left(sDbName, 3) = "SQL" Then
			sSql = "sp_helptext N'" & Replace(dbm.PadTableName(Trim(sTableName), sDbName), "'", "''") & "'"
			Call dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
			Do While dr.Read
				sViewSql = sViewSql & dr.GetValue(0) & ""
			Loop
			dr.Close()
		ElseIf sDbName = "MySql" Then
			' SHOW CREATE VIEW returns the name in column 0 and the statement in column 1, which
			' is prefixed here with a DROP and a GO separator.
			sSql = "SHOW CREATE VIEW " & QuoteMySqlName(sTableName)
			Call dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
			If dr.Read Then
				sViewSql = "DROP VIEW IF EXISTS " & dbm.PadTableName(Trim(sTableName), sDbName) & ";" & vbCrLf
				sViewSql &= "GO" & vbCrLf
				sViewSql &= dr.GetValue(1)
			End If
			dr.Close()
		ElseIf sDbName = "DB2" Then
			sSql = "select  CAST(CAST(TEXT AS CLOB(4096)) as varchar(6000)) from SYSCAT.VIEWS"
			' A bare name matches VIEWNAME in any schema, while a dotted name is compared with
			' SCHEMA.NAME; only the first row read is used.
			If sTableName.IndexOf(".") = -1 Then
				sSql = sSql & " where VIEWNAME = '" & Replace(sTableName, "'", "''") & "'"
			Else
				sSql = sSql & " where CONCAT(CONCAT(VIEWSCHEMA,'.'), VIEWNAME) = '" & Replace(sTableName, "'", "''") & "'"
			End If
			Call dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
			If dr.Read Then
				sViewSql &= dr.GetValue(0)
			End If
			dr.Close()
			sViewSql = Replace(sViewSql, "CREATE VIEW", "CREATE OR REPLACE VIEW")
		ElseIf sDbName = "ORA" Then
			' A bare Oracle name is qualified with the db query value, because the lookup compares
			' against OWNER.VIEW_NAME.
			If sTableName.IndexOf(".") = -1 Then
				' add db/schema name
				sTableName = Request.QueryString("db") & "." & sTableName
			End If
			sSql = "select TEXT from DBA_VIEWS where CONCAT(CONCAT(OWNER,'.'), VIEW_NAME) = '" & Replace(sTableName, "'", "''") & "'"
			' Adds ChunkSize=2000 when absent, inserting a separator first, e.g. "Data Source=x"
			' becomes "Data Source=x;ChunkSize=2000".
			If sConnectionString.ToLower.IndexOf("chunksize") = -1 Then
				If Right(Trim(sConnectionString), 1) <> ";" Then sConnectionString &= ";"
				sConnectionString &= "ChunkSize=2000"
			End If
			Call dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
			If dr.Read Then
				' The TEXT column holds only the query, so the CREATE OR REPLACE header is added
				' in front of it.
				sViewSql &= "CREATE OR REPLACE VIEW " & sTableName & " AS" & vbCrLf
				sViewSql &= dr.GetValue(0)
			End If
			dr.Close()
		ElseIf sDbName = "JET" AndAlso iConnectionType = 1 Then
			dbm.bShowViewsOnly = True
			Dim dt As DataTable = dbm.GetSchemaTable(sConnectionString, iConnectionType, sDbName)
			For i As Long = 0 To dt.Rows.Count - 1
				Dim sCurName As String = dt.Rows(i)("TABLE_NAME") & ""
				If sCurName = RemoveBrackets(sTableName) Then
					sViewSql = "DROP VIEW " & dbm.PadTableName(Trim(sTableName), sDbName) & vbCrLf
					sViewSql &= "GO" & vbCrLf
					sViewSql &= "CREATE VIEW " & dbm.PadTableName(Trim(sTableName), sDbName) & " AS " & vbCrLf
					sViewSql += dt.Rows(i)("VIEW_DEFINITION") & ""
					Exit Sub
				End If
			Next
		End If

	End Sub

	''' <summary>
	''' Splits the name on dots outside backticks and wraps each part in backticks with inner
	''' backticks doubled, e.g. db.`my.view` gives `db`.`my.view` and a.b gives `a`.`b`.
	''' </summary>
	Private Function QuoteMySqlName(ByVal s As String) As String
		Dim parts As New System.Collections.Generic.List(Of String)
		Dim sb As New System.Text.StringBuilder()
		Dim bQuoted As Boolean = False
		Dim sName As String = Trim(s)
		Dim i As Integer = 0
		While i < sName.Length
			Dim c As Char = sName(i)
			If c = "`"c Then
				' Inside a quoted part, a doubled backtick is one literal backtick, so the second
				' one is skipped.
				If bQuoted AndAlso i + 1 < sName.Length AndAlso sName(i + 1) = "`"c Then
					sb.Append("`"c)
					i += 1
				Else
					bQuoted = Not bQuoted
				End If
			ElseIf c = "."c AndAlso Not bQuoted Then
				parts.Add("`" & sb.ToString().Replace("`", "``") & "`")
				sb.Length = 0
			Else
				sb.Append(c)
			End If
			i += 1
		End While
		' The last part is added after the loop, so empty input yields a single pair of backticks.
		parts.Add("`" & sb.ToString().Replace("`", "``") & "`")
		Return String.Join(".", parts.ToArray())
	End Function

	''' <summary>
	''' Removes every bracket, including any inside the name itself.
	''' </summary>
	Private Function RemoveBrackets(ByVal s As String) As String
		s = Replace(s, "[", "")
		s = Replace(s, "]", "")
		Return s
	End Function

	''' <summary>
	''' For SQL-prefixed databases, CREATE VIEW is replaced with ALTER VIEW in any letter case;
	''' every other database gets the text back unchanged.
	''' </summary>
	Public Function PadEditSql(ByVal s As String) As String
		If Left(sDbName, 3) = "SQL" Then
			Return Replace(s, "CREATE VIEW", "ALTER VIEW", , , CompareMethod.Text)
		ElseIf sDbName = "MySql" Then
			Return s
		End If
		Return s
	End Function

End Class


Public Class viewViews
	Inherits DbAdminBase

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Call RestoreSession(False, True)
		sConnectionId = Request.QueryString("connectionId")
		Call SetConnection()
		Call UpdateConnectionStringDb()
	End Sub

	''' <summary>
	''' DB2 views come from its catalog with dates, while all other databases use the generic schema
	''' table.
	''' </summary>
	Protected Sub GetViewsTable()
		If sDbName = "DB2" Then
			GetViewsTable_DB2()
		Else
			GetViewsTableOther()
		End If
	End Sub

	Protected Sub GetViewsTable_DB2()
		Response.Write("<table border=1 cellspacing=1 width='100%'>")
		Response.Write("<tr>")
		Response.Write("<th>View Name</th>")
		Response.Write("<th>Create Date</th>")
		Response.Write("<th>Alter Date</th>")
		Response.Write("<th>Delete</th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		Dim dbm As New DbManager(Application)
		' Lists catalog objects of type V, skipping schemas that begin with SYS, sorted by schema
		' and then by name.
		Dim sSql As String = "SELECT TABSCHEMA AS TABLE_SCHEMA, TABNAME AS TABLE_NAME, CREATE_TIME, ALTER_TIME FROM SYSCAT.TABLES WHERE TABSCHEMA NOT LIKE 'SYS%' AND TYPE = 'V' ORDER BY TABSCHEMA, TABNAME"
		Dim dt As DataTable = dbm.GetTable(sSql, sConnectionString, iConnectionType)
		Dim sClass As String = ""
		Dim sDb As String = Trim(Request.QueryString("db") & "")
		For i As Long = 0 To dt.Rows.Count - 1
			Dim sSchema As String = dt.Rows(i)("TABLE_SCHEMA") & ""
			Dim sName As String = dt.Rows(i)("TABLE_NAME") & ""
			Dim sDateCreated As String = dt.Rows(i)("CREATE_TIME") & ""
			Dim sDateAltered As String = dt.Rows(i)("ALTER_TIME") & ""
			sName = dbm.PadColumnName(sName, Me.sDbName, False)

			' DB2 names are always shown with their schema, even when that schema is a default
			' one.
			Dim sDisplayName As String = sSchema & "." & sName

			Response.Write("<tr " & sClass & ">")
			Response.Write("<td id='dtName" & i & "'><a href='viewView.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&view=" & Server.UrlEncode(sDisplayName) & "'><img src='../images/table_sql_view.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sDisplayName) & "</a></td>")
			Response.Write("<td>" & sDateCreated & "</td>")
			Response.Write("<td>" & sDateAltered & "</td>")
			' Delete receives the row index i, which matches the dtName id of the cell holding the
			' view name.
			Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
			Response.Write("</tr>" & vbCrLf)
			' Rows alternate between shaded and plain.
			If sClass = "" Then
				sClass = " class=Shade"
			Else
				sClass = ""
			End If
		Next
		Response.Write("</table>")
	End Sub


	Protected Sub GetViewsTableOther()
		Response.Write("<table border=1 cellspacing=1 width='100%'>")
		Response.Write("<tr>")
		Response.Write("<th>View Name</th>")
		Response.Write("<th>Delete</th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		Dim dbm As New DbManager(Application)
		dbm.bShowViewsOnly = True
		Dim dt As DataTable = dbm.GetSchemaTable(sConnectionString, iConnectionType, "")
		Dim sClass As String = ""
		Dim sFullName As String = ""
		Dim sDb As String = Trim(Request.QueryString("db") & "")
		' For Oracle, the db query value becomes the schema filter.
		If Me.sDbName = "ORA" AndAlso sDb <> "" Then
			Me.sSchemaName = sDb
		End If
		For i As Long = 0 To dt.Rows.Count - 1
			Dim sSchema As String = dt.Rows(i)("TABLE_SCHEMA") & ""
			Dim sName As String = dt.Rows(i)("TABLE_NAME") & ""
			sName = dbm.PadColumnName(sName, Me.sDbName, False)
			' An empty sSchemaName lists every schema, and skipped rows still use up an index i,
			' so the dtName ids can have gaps.
			If Me.sSchemaName = "" Or Me.sSchemaName = sSchema Then
				' Views in an empty or dbo schema are shown and linked by their bare name.
				If sSchema = "" Or sSchema = "dbo" Then
					sFullName = sName
				Else
					sFullName = sSchema & "." & sName
				End If
				Response.Write("<tr " & sClass & ">")
				Response.Write("<td id='dtName" & i & "'><a href='viewView.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & Server.UrlEncode(sDb) & "&view=" & Server.UrlEncode(sFullName) & "'><img src='../images/table_sql_view.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sFullName) & "</a></td>")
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
	End Sub

End Class
