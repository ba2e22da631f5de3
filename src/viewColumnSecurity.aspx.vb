' Lists the column-level privileges granted on one column and writes them as an HTML table with a
' delete icon per row. Page_Load stores the database, connection, table and column from the query
' string. GetTable picks a catalog view by engine and reads the grants. For each row it writes a
' hidden field holding text for removing that grant, indexed to match the icon's Delete call.
Imports System.Data
Imports System.Math

Public Class viewColumnSecurity
	Inherits DbAdminBase
	Public sColumnName As String = ""

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Put user code to initialize the page here
		RestoreSession(False, False)
		sDatabaseName = Request.QueryString("db")
		sConnectionId = Request.QueryString("connectionId")
		sTableName = Request.QueryString("table")
		sColumnName = Request.QueryString("column")
		SetConnection()
		' retrieve connection string and db name
		UpdateConnectionStringDb()
	End Sub

	Public Sub GetTable()
		' Only connection, database and table are checked here; the column is not.
		If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Or Trim(sTableName) = "" Then
			Exit Sub
		End If
		Dim oDbManager As New DbManager(Application)
		Dim sSql As String = ""
		If Left(sDbName, 3) = "SQL" Then
			sSql = "SELECT GRANTEE, PRIVILEGE_TYPE, IS_GRANTABLE " & _
			" FROM INFORMATION_SCHEMA.COLUMN_PRIVILEGES " & _
			" WHERE COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
			' A dotted name is compared with schema.table, and a plain one with the table name in
			' any schema.
			If sTableName.IndexOf(".") <> -1 Then
				sSql = sSql & " AND TABLE_SCHEMA + '.' + TABLE_NAME"
			Else
				sSql = sSql & " AND TABLE_NAME"
			End If
			sSql = sSql & " = '" & oDbManager.PadQuotes(sTableName) & "'"
		ElseIf sDbName = "ORA" Then
			' The aliases give Oracle's columns the same names as the INFORMATION_SCHEMA ones, so
			' the row loop reads every engine alike.
			sSql = "SELECT GRANTEE, PRIVILEGE AS PRIVILEGE_TYPE, GRANTABLE AS IS_GRANTABLE " & _
			 " FROM DBA_COL_PRIVS WHERE COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "' AND "
			If sTableName.IndexOf(".") <> -1 Then
				sSql = sSql & " OWNER || '.' || TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'"
			Else
				' A plain name takes its owner from the db parameter.
				sSql = sSql & " TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'" & _
				" AND OWNER = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
			End If
		ElseIf sDbName = "MySql" Then
			sSql = "SELECT GRANTEE, PRIVILEGE_TYPE, IS_GRANTABLE " & _
			" FROM INFORMATION_SCHEMA.COLUMN_PRIVILEGES" & _
			" WHERE COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "' and TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "' and TABLE_SCHEMA = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
		End If
		' Engines with no query here, such as JET, produce no output at all.
		If sSql = "" Then Exit Sub

		Dim dt As DataTable = oDbManager.GetTable(sSql, sConnectionString, iConnectionType)

		If (dt.Rows.Count = 0) Then Exit Sub

		Response.Write("<table border=1 cellspacing=1 width='100%'>" & vbCrLf)
		Response.Write("<tr>" & vbCrLf)
		Response.Write("<th>Grantee</th>" & vbCrLf)
		Response.Write("<th>Type</th>" & vbCrLf)
		Response.Write("<th>Is Grantable</th>" & vbCrLf)
		Response.Write("<th><br></th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		Dim i As Integer
		Dim sDelSql, sGrantee, sType, sIsGrantable As String
		For i = 0 To dt.Rows.Count - 1
			Response.Write("<tr>" & vbCrLf)
			sGrantee = dt.Rows(i)("GRANTEE") & ""
			sType = dt.Rows(i)("PRIVILEGE_TYPE") & ""
			sIsGrantable = dt.Rows(i)("IS_GRANTABLE") & ""

			' compose delete sql
			sDelSql = sType & " ON ? FROM " & sGrantee
			If Left(sDbName, 3) = "SQL" AndAlso sIsGrantable = "YES" Then
				sDelSql = sDelSql & " CASCADE"
			ElseIf sDbName = "MySql" Or sDbName = "ORA" Then
				sDelSql = sType & " ? FROM " & sGrantee
			End If

			Response.Write("<td>" & Server.HtmlEncode(sGrantee) & "</td>" & vbCrLf)
			Response.Write("<td>" & Server.HtmlEncode(sType) & "</td>" & vbCrLf)
			' The hidden field name, hdnDel plus the row index, matches the index passed to Delete
			' in the same row.
			Response.Write("<td>" & Server.HtmlEncode(sIsGrantable) & "<input type=hidden name=hdnDel" & i & " value=""" & Server.HtmlEncode(sDelSql) & """></td>" & vbCrLf)
			Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
			Response.Write("</tr>" & vbCrLf)
		Next
		Response.Write("</table>")
		dt.Dispose()
	End Sub
End Class
