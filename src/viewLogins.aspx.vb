''' <summary>
''' Lists the logins or users of the database server picked by the "connectionId" query value,
''' writing an HTML table straight into the response. Page_Load restores the session and sets up the
''' connection. GetTable then picks a routine by the inherited sDbName: names starting with "SQL",
''' "ORA", or "MySql", and any other value writes nothing. Each routine queries that server's user
''' catalog through DbManager, sorts the rows by name, and writes one row per login. Each row has a
''' link to a detail page and a delete icon whose Delete(i) call shares its index with the "dtName"
''' + i id of the name cell. Rows alternate the Shade class, and any exception is written out as its
''' message.
''' </summary>
Public Class viewLogins

	Inherits DbAdminBase

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		RestoreSession(False, True)

		' The id is stored before SetConnection runs, and GetTable returns early when it is blank.
		sConnectionId = Request.QueryString("connectionId")

		SetConnection()
	End Sub

	Sub GetTable()
		' A blank or whitespace-only id writes nothing at all, not even an empty table.
		If Trim(sConnectionId) = "" Then
			Return
		End If

		Try
			' Only the first three characters are compared, so every engine name beginning with
			' "SQL" shares the SQL Server routine.
			If Left(sDbName, 3) = "SQL" Then
				GetTable_SqlServer()
			ElseIf sDbName = "ORA" Then
				GetTable_ORA()
			ElseIf sDbName = "MySql" Then
				GetTable_MySql()
			End If

		Catch e As Exception
			' The message is written where the table would be, after any rows already sent, so the
			' page may show a partial table followed by the error.
			Response.Write(e.Message)
		End Try

	End Sub

	''' <summary>
	''' Reads one row per account from mysql.user, with a Y/N flag per global privilege, and shows
	''' each flag as an icon.
	''' </summary>
	Private Sub GetTable_MySql()
		Dim sSql As String = _
			"select User, Select_priv, Insert_priv, Update_priv, Delete_priv, Create_priv, " & _
			"Drop_priv, Reload_priv, Shutdown_priv, Process_priv, File_priv, Grant_priv, " & _
			"References_priv, Index_priv, Alter_priv from mysql.user"
		Dim oManager As New DbManager(Application)
		Dim dt As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)
		' No rows means no output at all; the header row is written only when there is data.
		If dt.Rows.Count = 0 Then Exit Sub

		Response.Write("<table border=1 cellspacing=1 width='100%'>")
		Response.Write("<tr>")

		Response.Write("<th>User Name</th>" & vbCrLf)
		Response.Write("<th>Select</th>" & vbCrLf)
		Response.Write("<th>Insert</th>" & vbCrLf)
		Response.Write("<th>Update</th>" & vbCrLf)
		Response.Write("<th>Delete</th>" & vbCrLf)
		Response.Write("<th>Create</th>" & vbCrLf)
		Response.Write("<th>Drop</th>" & vbCrLf)
		Response.Write("<th>Reload</th>" & vbCrLf)
		Response.Write("<th>Shutdown</th>" & vbCrLf)
		Response.Write("<th>Process</th>" & vbCrLf)
		Response.Write("<th>File</th>" & vbCrLf)
		Response.Write("<th>Grant</th>" & vbCrLf)
		Response.Write("<th>References</th>" & vbCrLf)
		Response.Write("<th>Index</th>" & vbCrLf)
		Response.Write("<th>Alter</th>" & vbCrLf)

		' This second "Delete" header is the action column for the delete icon, not the
		' Delete_priv column headed above.
		Response.Write("<th>Delete</th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		Dim sClass As String = ""
		Dim i As Long
		Dim sName As String
		' The db query value is only passed on in the detail link; appending "" turns a missing
		' value into "" before Trim.
		Dim sDb As String = Trim(Request.QueryString("db") & "")

		Dim dv As New DataView(dt)
		' After sorting, i is the position in the view, not in dt, so the dtName id and the
		' Delete(i) argument of one row refer to the same sorted login.
		dv.Sort = "User"
		For i = 0 To dv.Count - 1
			sName = dv(i)("User") & ""
			Response.Write("<tr " & sClass & ">")

			' The name is URL-encoded inside the href and HTML-encoded as link text, so quotes or
			' ampersands in a user name cannot break the markup.
			Response.Write("<td id='dtName" & i & "'><a href='viewLogin_MySql.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&db=" & _
				Server.UrlEncode(sDb) & "&login=" & _
				Server.UrlEncode(sName) & _
				"'><img src='../images/ext/person1.gif' border='0' width=16 height=16> " & _
				Server.HtmlEncode(sName) & "</a></td>" & vbCrLf)

			' Appending "" turns a DBNull flag into "", which GetCheckedIcon shows as unchecked.
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Select_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Insert_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Update_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Delete_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Create_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Drop_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Reload_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Shutdown_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Process_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("File_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Grant_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("References_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Index_priv") & "") & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & GetCheckedIcon(dv(i)("Alter_priv") & "") & "</td>" & vbCrLf)

			Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>" & vbCrLf)
			Response.Write("</tr>" & vbCrLf)

			' Toggling after each row gives no class to rows 0, 2, 4 and " class=Shade" to rows 1,
			' 3, 5.
			If sClass = "" Then
				sClass = " class=Shade"
			Else
				sClass = ""
			End If
		Next ' i

		Response.Write("</table>")

	End Sub

	''' <summary>
	''' Only "Y" in either case gives the checked image; "N", "" and any other value give the
	''' unchecked one.
	''' </summary>
	Private Function GetCheckedIcon(ByVal s As String) As String
		If UCase(s) = "Y" Then
			Return "<img src='../images/checked.gif' width=13 height=13>"
		End If
		Return "<img src='../images/unchecked.gif' width=13 height=13>"
	End Function

	''' <summary>
	''' Reads syslogins and skips names starting with "##"; the remaining columns are shown as text.
	''' </summary>
	Private Sub GetTable_SqlServer()
		Dim sSql As String = _
			"SELECT name, createdate, updatedate, dbname, [language] FROM master.dbo.syslogins where substring(name,1,2) <> '##'"
		Dim oManager As New DbManager(Application)
		Dim dt As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)
		If dt.Rows.Count = 0 Then Exit Sub

		Response.Write("<table border=1 cellspacing=1 width='100%'>")
		Response.Write("<tr>")
		Response.Write("<th>Login Name</th>")
		Response.Write("<th>Date Created</th>")
		Response.Write("<th>Date Updated</th>")
		Response.Write("<th>Database</th>" & vbCrLf)
		Response.Write("<th>Language</th>" & vbCrLf)
		Response.Write("<th>Delete</th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		Dim sClass As String = ""
		Dim sDateCreated, sDateUpdated As String
		Dim i As Long
		Dim sName, sDb, sLang As String

		Dim dv As New DataView(dt)
		' Sorting by name keeps the dtName and Delete indexes in the displayed order.
		dv.Sort = "name"
		For i = 0 To dv.Count - 1
			sName = dv(i)("name") & ""
			sDateCreated = dv(i)("createdate") & ""
			sDateUpdated = dv(i)("updatedate") & ""
			sDb = dv(i)("dbname") & ""
			sLang = dv(i)("language") & ""
			Response.Write("<tr " & sClass & ">")

			Response.Write("<td id='dtName" & i & "'><a href='viewLogin.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&login=" & _
				Server.UrlEncode(sName) & _
				"'><img src='../images/ext/person2.gif' border='0' width=16 height=16> " & _
				Server.HtmlEncode(sName) & "</a></td>")

			Response.Write("<td align=center>" & Server.HtmlEncode(sDateCreated) & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & Server.HtmlEncode(sDateUpdated) & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & Server.HtmlEncode(sDb) & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & Server.HtmlEncode(sLang) & "</td>" & vbCrLf)

			Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
			Response.Write("</tr>" & vbCrLf)

			If sClass = "" Then
				sClass = " class=Shade"
			Else
				sClass = ""
			End If
		Next ' i

		Response.Write("</table>")

		' The view and table are released once the whole table has been written.
		dv.Dispose()
		dt.Dispose()
	End Sub

	''' <summary>
	''' Reads ALL_USERS and shows the name, numeric id and creation date, sorted by USERNAME.
	''' </summary>
	Private Sub GetTable_ORA()
		Dim sSql As String = "select USERNAME, USER_ID, CREATED from ALL_USERS"

		Dim oManager As New DbManager(Application)
		Dim dt As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)
		' Same as the other routines: an empty result writes nothing.
		If dt.Rows.Count = 0 Then Exit Sub

		Response.Write("<table border=1 cellspacing=1 width='100%'>")
		Response.Write("<tr>")
		Response.Write("<th>User Name</th>")
		Response.Write("<th>User ID</th>")
		Response.Write("<th>Date Created</th>")
		Response.Write("<th>Delete</th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		Dim sClass As String = ""
		Dim sCreated As String
		Dim i As Long
		Dim sName, sId As String

		Dim dv As New DataView(dt)
		dv.Sort = "USERNAME"
		For i = 0 To dv.Count - 1
			sName = dv(i)("USERNAME") & ""
			sCreated = dv(i)("CREATED") & ""
			sId = dv(i)("USER_ID") & ""
			Response.Write("<tr " & sClass & ">")

			Response.Write("<td id='dtName" & i & "'><a href='viewLogin.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&login=" & _
				Server.UrlEncode(sName) & _
				"'><img src='../images/ext/person2.gif' border='0' width=16 height=16> " & _
				Server.HtmlEncode(sName) & "</a></td>")

			Response.Write("<td align=center>" & Server.HtmlEncode(sId) & "</td>" & vbCrLf)
			Response.Write("<td align=center>" & Server.HtmlEncode(sCreated) & "</td>" & vbCrLf)

			Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
			Response.Write("</tr>" & vbCrLf)

			If sClass = "" Then
				sClass = " class=Shade"
			Else
				sClass = ""
			End If
		Next ' i

		Response.Write("</table>")

		dv.Dispose()
		dt.Dispose()
	End Sub

End Class
