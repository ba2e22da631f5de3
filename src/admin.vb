Imports System.Text

''' <summary>
''' Admin page for roles: it lists roles, adds, renames or deletes them, and sets each role's member
''' users. Page_Load handles the posted button first and then reloads the role name. The page markup
''' then calls GetRoleList and the two user select builders, which read the iRoleId, sRoleName and
''' sMsg fields set during the postback.
''' </summary>
Public Class role
	Inherits RpBase

#Region " Web Form Designer Generated Code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Role id kept as digit-only text or "", where "0" stands for the New Role entry. It comes
	''' from the hidden field, and AddRole replaces it with the new row's id.
	''' </summary>
	Public iRoleId As String
	Public sRoleName As String
	''' <summary>
	''' Text shown back to the admin; a later assignment in the same request replaces an earlier
	''' one.
	''' </summary>
	Public sMsg As String

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Makes the response expire at once, so the browser fetches the list again instead of
		' showing a cached copy after a change.
		Response.Expires = 0

		' Response.Redirect ends the response, so a request with no user in the session never
		' reaches the handlers below; the current script path rides along as the return target.
		If Trim(Session("UserId")) = "" Then
			Response.Redirect("../login.aspx?redirect=" + Request.ServerVariables("SCRIPT_NAME"))
		End If

		If Session("IsAdmin") = False Then
			Response.Redirect("../DbAdmin/design.aspx")
		End If

		Me.iRoleId = GetSafeId(Request.Form("hdnRoleId"))

		' The name check comes before both add and update. Returning early skips the write and
		' SetRoleName, so sRoleName keeps the name just typed, as CheckName stored it.
		If Request.Form("btnAdd") <> "" Or Request.Form("btnUpdate") <> "" Then
			Dim lCount As Long
			lCount = CheckName()
			If lCount <> 0 Then
				Me.sMsg = "Name is not unique.  Please choose another name."
				Return
			End If
		End If

		' AddRole must run before UpdateUsers, because it sets iRoleId to the new identity that
		' the membership rows are written under.
		If Request.Form("btnAdd") <> "" Then
			AddRole()
			UpdateUsers()
		ElseIf Request.Form("btnUpdate") <> "" Then
			UpdateRole()
			UpdateUsers()
		ElseIf Request.Form("btnDelete") <> "" Then
			' GetValues gives Nothing when no checkbox was ticked. Each ticked value is reduced to
			' digits before use, and a failed delete leaves its text in sMsg.
			If Not Request.Form.GetValues("chkDelete") Is Nothing Then
				For i As Integer = 0 To Request.Form.GetValues("chkDelete").Length - 1
					DeleteRole(GetSafeId(Request.Form.GetValues("chkDelete")(i)))
				Next
			End If
		End If

		' Reads the stored name after any write, so the form shows what the table now holds.
		SetRoleName()

	End Sub

	''' <summary>
	''' Returns the parsed number as text, or "" for anything Long.TryParse rejects. For example "
	''' 42 " gives "42", "007" gives "7", and "abc" or "" gives "".
	''' </summary>
	Private Function GetSafeId(ByVal sValue As String) As String
		Dim lValue As Long
		If Long.TryParse(sValue, lValue) Then
			Return lValue.ToString()
		End If
		Return ""
	End Function

	''' <summary>
	''' Builds the role list as an HTML table. A "New Role" row with id "0" comes first, then one
	''' row per role, sorted by the second selected column, the name.
	''' </summary>
	Protected Function GetRoleList() As String
		Dim sSql As String
		sSql = "SELECT RoleId, RoleName FROM Role order by 2"

		Dim objDataReader As OleDb.OleDbDataReader

		Dim objMyHelper As New Helper(Me.Application)
		objDataReader = objMyHelper.GetDataReader(sSql)

		Dim sbHtml As New StringBuilder
		Dim sRoleId As String
		Dim sRoleName As String
		Dim iSelectedRoleId As String

		' The raw hidden field is compared as text with each id, so a posted "0" marks the New
		' Role row as current.
		iSelectedRoleId = Request.Form("hdnRoleId")

		sbHtml.Append("<table>")
		sbHtml.Append("<tr><td nowrap>")
		sbHtml.Append(GetRoleString("0", iSelectedRoleId, "New Role"))
		sbHtml.Append("</td></tr>")
		While objDataReader.Read
			sRoleId = objDataReader.GetValue(objDataReader.GetOrdinal("RoleId"))
			sRoleName = objDataReader.GetValue(objDataReader.GetOrdinal("RoleName"))
			sbHtml.Append("<tr><td nowrap>")
			sbHtml.Append(GetRoleString(sRoleId, iSelectedRoleId, sRoleName))
			sbHtml.Append("</td></tr>")
		End While
		sbHtml.Append("</table>")
		objDataReader.Close()

		Return sbHtml.ToString

	End Function

	''' <summary>
	''' The current role gets a ticked checkbox and an underlined name; every other role gets a link
	''' that calls the page script SelectRole with its id. The name is HTML-encoded before output.
	''' </summary>
	Private Function GetRoleString(ByVal iRoleId As String, ByVal iSelectedRoleId As String, ByVal sRoleName As String)
		Dim sbControl As New StringBuilder

		If iRoleId = iSelectedRoleId Then
			sbControl.Append("<input input type=checkbox name=chkDelete value='" + iRoleId + "' checked >")
			sbControl.Append("<u>")
		Else
			sbControl.Append("<input input type=checkbox name=chkDelete value='" + iRoleId + "' >")
			sbControl.Append("<a href='javascript: SelectRole(" + iRoleId + ")'>")
		End If
		sbControl.Append("<img src='../images/ext/men.gif' border=0 width=16 height=16'>")

		sbControl.Append(Server.HtmlEncode(sRoleName))

		If iRoleId = iSelectedRoleId Then
			sbControl.Append("</u>")
		Else
			sbControl.Append("</a>" + vbCrLf)
		End If

		Return sbControl.ToString

	End Function

	''' <summary>
	''' Stores the typed name in sRoleName and counts roles that already use it. On update the
	''' current role is left out of the count, so role 5 keeping its own name "Sales" counts 0 and
	''' passes.
	''' </summary>
	Private Function CheckName() As Long
		Me.sRoleName = Request.Form("txtRoleName") & ""
		Dim sSql As String
		Dim objMyHelper As New Helper(Me.Application)
		If Request.Form("btnUpdate") <> "" Then
			sSql = "SELECT count(*) FROM Role WHERE RoleName = '" + objMyHelper.PadQuotes(Me.sRoleName) + "' and RoleId <> " & Me.iRoleId
		Else
			sSql = "SELECT count(*) FROM Role WHERE RoleName = '" + objMyHelper.PadQuotes(Me.sRoleName) + "'"
		End If
		Return objMyHelper.GetSingleSqlValue(sSql)

	End Function

	''' <summary>
	''' Skips the lookup for the New Role entry or an empty id. When no row matches, sRoleName keeps
	''' whatever CheckName stored.
	''' </summary>
	Private Function SetRoleName() As String
		If Me.iRoleId = "0" Or Me.iRoleId = "" Then
			Exit Function
		End If

		Dim sSql As String
		sSql = "SELECT RoleName FROM Role Where RoleId = " & Me.iRoleId

		Dim objMyHelper As New Helper(Me.Application)
		Dim objDataReader As OleDb.OleDbDataReader

		objDataReader = objMyHelper.GetDataReader(sSql)

		If objDataReader.Read() Then
			Me.sRoleName = objDataReader.GetValue(objDataReader.GetOrdinal("RoleName")) & ""
		End If
		objDataReader.Close()

	End Function

	Private Sub AddRole()
		Dim objMyHelper As New Helper(Me.Application)
		Dim sSql As String
		sSql = "INSERT INTO Role (RoleName) VALUES ('" + _
		objMyHelper.PadQuotes(Request.Form("txtRoleName")) + "'); select @@IDENTITY"

		Me.iRoleId = objMyHelper.GetSingleSqlValue(sSql)

	End Sub

	Private Sub UpdateRole()
		' "0" or "" means no existing role is selected, so there is nothing to rename.
		If Me.iRoleId = "0" Or Me.iRoleId = "" Then
			Return
		End If

		Dim objMyHelper As New Helper(Me.Application)
		Dim sSql As String
		sSql = "UPDATE Role SET RoleName = '" + _
		objMyHelper.PadQuotes(Request.Form("txtRoleName")) + "' Where RoleId = " + Me.iRoleId

		objMyHelper.ExecuteCommand(sSql)

	End Sub

	Private Sub DeleteRole(ByVal sRoleId As String)
		' Skips the New Role checkbox, whose value is "0", and any value GetSafeId emptied.
		If sRoleId = "0" Or sRoleId = "" Then
			Return
		End If

		Dim objMyHelper As New Helper(Me.Application)
		Dim sSql As String
		sSql = "Delete FROM Role Where RoleId = " + sRoleId

		Try
			objMyHelper.ExecuteCommand(sSql)
		Catch ex As Exception
			Me.sMsg = "You cannot delete role that has users. " & ex.Message
		End Try

	End Sub

	'OPTION SELECT []******************************************************
	Public Function GetSelect(ByVal sSql As String, ByRef selectedItem As String) As String
		' Hands the query to Helper.GetSelect, which builds the select markup from its rows.
		Dim objMyHelper As New Helper(Me.Application)
		Return objMyHelper.GetSelect(sSql, selectedItem)
	End Function

	''' <summary>
	''' Replaces the role's membership as a whole: it deletes every UserRole row for the role, then
	''' inserts one row per posted user id. If nothing is posted, the role ends up with no users.
	''' Ids that GetSafeId empties are skipped.
	''' </summary>
	Private Sub UpdateUsers()
		If Me.iRoleId = "0" Or Me.iRoleId = "" Then
			Return
		End If

		Dim sSql As String
		ExecuteSql("DELETE FROM UserRole WHERE RoleId = " + Me.iRoleId)

		Dim sUserId As String
		Dim i As Integer
		If Not Request.Form.GetValues("selSelectedUser") Is Nothing Then
			' The loop counts from 1, so GetValue(i - 1) reads entries 0 through Length - 1.
			For i = 1 To Request.Form.GetValues("selSelectedUser").Length
				sUserId = GetSafeId(Request.Form.GetValues("selSelectedUser").GetValue(i - 1))
				If sUserId <> "" Then
					sSql = "INSERT INTO UserRole (RoleId, UserId) VALUES(" _
					+ Me.iRoleId + ", " + sUserId + ")"
					ExecuteSql(sSql)
				End If
			Next
		End If
	End Sub

	Private Sub ExecuteSql(ByRef sSql As String)
		Dim objMyHelper As New Helper(Me.Application)
		objMyHelper.ExecuteCommand(sSql)
	End Sub

	''' <summary>
	''' Removes CR+LF pairs, lone CRs and double quotes so the message fits inside a double-quoted
	''' script string; a lone LF stays. For example, Can't&lt;CRLF&gt;"x" becomes Can'tx.
	''' </summary>
	Public Function FormatMsg(ByVal s As String) As String
		s = Replace(s, vbCrLf, "")
		s = Replace(s, vbCr, "")
		s = Replace(s, """", "")
		Return s

	End Function

	Public Function GetSelectedUsersSelect() As String
		' An empty id becomes "0" so the query stays well formed; this also changes iRoleId for
		' the rest of the request.
		If Me.iRoleId = "" Then
			Me.iRoleId = "0"
		End If

		Dim sSql As String
		' Users linked to this role through UserRole, with first and last name joined by a space
		' and sorted by that full name.
		sSql = "SELECT u.UserId, u.FirstName + ' ' + u.LastName AS FullName FROM AppUser u INNER JOIN UserRole r ON u.UserId = r.UserId WHERE r.RoleId = " + Me.iRoleId + "  Order By 2"

		Return GetSelect(sSql, "")

	End Function

	Public Function GetAvailableUsersSelect() As String
		If Me.iRoleId = "" Then
			Me.iRoleId = "0"
		End If

		Dim sSql As String
		' The left join keeps only users with no UserRole row for this role, so this lists the
		' users not yet in it.
		sSql = "SELECT u.UserId, u.FirstName + ' ' + u.LastName AS FullName FROM AppUser u LEFT OUTER JOIN UserRole r ON u.UserId = r.UserId AND r.RoleId = " + Me.iRoleId + " WHERE r.UserId IS NULL Order By 2"

		Return GetSelect(sSql, "")

	End Function

	'Pad for javascript
	Public Function PadJS(ByVal sValue As String) As String
		' Blank or whitespace-only input gives ""; otherwise only backslashes are doubled, so a\b
		' becomes a\\b and quotes are left as they are.
		If Trim(sValue) = "" Then
			Return ""
		End If

		Return sValue.Replace("\", "\\")

	End Function

End Class

''' <summary>
''' Admin page for user accounts: it lists users, adds, updates or deletes them, and sets each
''' user's roles. One posted btnAction value chooses the action. When no action is posted, GetUser
''' fills the public fields that the form markup reads.
''' </summary>
Public Class user
	Inherits RpBase

#Region " Web Form Designer Generated Code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		InitializeComponent()
	End Sub

#End Region

	Public sMsg As String
	Public sUserName As String
	Public sPassword As String
	Public sFirstName As String
	Public sLastName As String
	Public sEmail As String
	''' <summary>
	''' Holds "checked" for the admin checkbox attribute when the loaded user is an admin; otherwise
	''' it stays unset.
	''' </summary>
	Public sIsAdmin As String

	''' <summary>
	''' User id as digit-only text or "", where "0" stands for the New User entry.
	''' </summary>
	Public iUserId As String

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Response.Expires = 0

		If Trim(Session("UserId")) = "" Then
			Response.Redirect("../login.aspx?redirect=" + Request.ServerVariables("SCRIPT_NAME"))
		End If

		If Session("IsAdmin") = False Then
			Response.Redirect("../DbAdmin/design.aspx")
		End If

		Me.iUserId = GetSafeId(Request.Form("hdnUserId"))

		' The same uniqueness check as for roles, on UserName; a clash returns before any write or
		' reload.
		If Request.Form("btnAction") = "Add" Or Request.Form("btnAction") = "Update" Then
			Dim lCount As Long
			lCount = CheckName()
			If lCount <> 0 Then
				Me.sMsg = "Name is not unique.  Please choose another name."
				Return
			End If
		End If

		' Delete does not call GetUser afterwards, so the form fields stay empty after a delete.
		Select Case Request.Form("btnAction")
			Case "Add"
				AddUser()
			Case "Update"
				UpdateUser()
			Case "Delete"
				If Not Request.Form.GetValues("chkDeleteUser") Is Nothing Then
					For i As Integer = 0 To Request.Form.GetValues("chkDeleteUser").Length - 1
						DeleteUser(GetSafeId(Request.Form.GetValues("chkDeleteUser")(i)))
					Next
				End If
			' Any other value, including none, loads the selected user into the form fields.
			Case Else
				GetUser()
		End Select

	End Sub

	Private Function GetSafeId(ByVal sValue As String) As String
		Dim lValue As Long
		If Long.TryParse(sValue, lValue) Then
			Return lValue.ToString()
		End If
		Return ""
	End Function

	''' <summary>
	''' Builds the user table the same way as the role list: "New User" first, then each user by
	''' UserName, with the current one underlined.
	''' </summary>
	Protected Function GetUserList() As String
		Dim sSql As String
		Dim objDataReader As OleDb.OleDbDataReader
		Dim objMyHelper As New Helper(Me.Application)
		Dim sbHtml As New StringBuilder
		Dim sUserId As String
		Dim sUserName As String
		Dim sSelectedUserId As String

		sSql = "SELECT UserId, UserName FROM AppUser order by 2"
		objDataReader = objMyHelper.GetDataReader(sSql)

		sSelectedUserId = Request.Form("hdnUserId")
		sbHtml.Append("<table>")
		sbHtml.Append("<tr><td nowrap>")
		sbHtml.Append(GetUserString("0", sSelectedUserId, "New User"))
		sbHtml.Append("</td></tr>")
		While objDataReader.Read
			sUserId = objDataReader.GetValue(objDataReader.GetOrdinal("UserId"))
			sUserName = objDataReader.GetValue(objDataReader.GetOrdinal("UserName"))
			sbHtml.Append("<tr><td nowrap>")
			sbHtml.Append(GetUserString(sUserId, sSelectedUserId, sUserName))
			sbHtml.Append("</td></tr>")
		End While
		sbHtml.Append("</table>")
		objDataReader.Close()

		Return sbHtml.ToString

	End Function

	''' <summary>
	''' The New User checkbox is written disabled, and a browser does not post disabled inputs, so
	''' "0" is never sent as a delete target. For other ids sDisabled stays unset and adds nothing
	''' to the tag.
	''' </summary>
	Private Function GetUserString(ByVal iUserId As String, ByVal iSelectedUserId As String, ByVal sUserName As String)
		Dim sbControl As New StringBuilder

		Dim sDisabled As String
		If iUserId = "0" Then
			sDisabled = " disabled "
		End If

		If iUserId = iSelectedUserId Then
			sbControl.Append("<input input type=checkbox name=chkDeleteUser value='" + iUserId + "' checked " + sDisabled + ">")
			sbControl.Append("<u>")
		Else
			sbControl.Append("<input input type=checkbox name=chkDeleteUser value='" + iUserId + "'" + sDisabled + ">")
			sbControl.Append("<a href='javascript: SelectUser(" + iUserId + ")'>")
		End If
		sbControl.Append("<img src='../images/ext/person1.gif' border=0 width=16 height=16'>")
		sbControl.Append(Server.HtmlEncode(sUserName))
		If iUserId = iSelectedUserId Then
			sbControl.Append("</u>")
		Else
			sbControl.Append("</a>" + vbCrLf)
		End If

		Return sbControl.ToString()

	End Function

	''' <summary>
	''' Stores the typed UserName and counts other accounts using it. On update the current user is
	''' left out of the count.
	''' </summary>
	Private Function CheckName() As Long
		Me.sUserName = Request.Form("txtUserName") & ""
		Dim sSql As String
		Dim objMyHelper As New Helper(Me.Application)
		If Request.Form("btnAction") = "Update" Then
			sSql = "SELECT count(*) FROM AppUser WHERE UserName = '" + objMyHelper.PadQuotes(Me.sUserName) + "' and UserId <> " & Me.iUserId
		Else
			sSql = "SELECT count(*) FROM AppUser WHERE UserName = '" + objMyHelper.PadQuotes(Me.sUserName) + "'"
		End If
		Return objMyHelper.GetSingleSqlValue(sSql)

	End Function

	''' <summary>
	''' Loads the user's row into the form fields and decrypts the stored password with Encoder so
	''' the form can show it. sIsAdmin is set only when IsAdmin reads True.
	''' </summary>
	Private Sub GetUser()
		If Me.iUserId = "" Or Me.iUserId = "0" Then
			Return
		End If

		Dim objEncoder As New Encoder
		Dim sSql As String
		sSql = "SELECT UserName, Password, FirstName, LastName, Email, IsAdmin FROM AppUser Where UserId = " & Me.iUserId

		Dim objMyHelper As New Helper(Me.Application)
		Dim objDataReader As OleDb.OleDbDataReader

		objDataReader = objMyHelper.GetDataReader(sSql)

		If objDataReader.Read() Then
			Me.sUserName = objDataReader.GetValue(objDataReader.GetOrdinal("UserName")) & ""
			Me.sPassword = objEncoder.Decrypt(objDataReader.GetValue(objDataReader.GetOrdinal("Password")) & "")
			Me.sFirstName = objDataReader.GetValue(objDataReader.GetOrdinal("FirstName")) & ""
			Me.sLastName = objDataReader.GetValue(objDataReader.GetOrdinal("LastName")) & ""
			Me.sEmail = objDataReader.GetValue(objDataReader.GetOrdinal("Email")) & ""
			If objDataReader.GetValue(objDataReader.GetOrdinal("IsAdmin")) = True Then
				Me.sIsAdmin = "checked"
			End If
		End If
		objDataReader.Close()

	End Sub

	Private Sub AddUser()
		Dim objEncoder As New Encoder
		Dim objMyHelper As New Helper(Me.Application)
		Dim sSql As String
		sSql = "INSERT INTO AppUser (UserName, Password, FirstName, LastName, Email, IsAdmin) VALUES ('" + _
		objMyHelper.PadQuotes(Request.Form("txtUserName")) + "', '" + _
		objMyHelper.PadQuotes(objEncoder.Encrypt(Request.Form("txtPassword"))) + "', '" + _
		objMyHelper.PadQuotes(Request.Form("txtFirstName")) + "', '" + _
		objMyHelper.PadQuotes(Request.Form("txtLastName")) + "', '" + _
		objMyHelper.PadQuotes(Request.Form("txtEmail")) + "', " & _
		objMyHelper.GetZeroIfEmpty(Request.Form("chkIsAdmin")) & "); select @@IDENTITY"

		Me.iUserId = objMyHelper.GetSingleSqlValue(sSql)

		UpdateUserRole()
		GetUser()

		Me.sMsg = Request.Form("txtUserName") + " is created."

	End Sub

	''' <summary>
	''' Rewrites every column, including the password, which is encrypted again from the posted
	''' text. GetUser then reloads the stored values.
	''' </summary>
	Private Sub UpdateUser()
		' Only the New User entry is refused here.
		If Me.iUserId = "0" Then
			Return
		End If

		Dim objMyHelper As New Helper(Me.Application)
		Dim objEncoder As New Encoder

		Dim sSql As String
		sSql = "UPDATE AppUser SET UserName = '" + _
		objMyHelper.PadQuotes(Request.Form("txtUserName")) + "', Password = '" + _
		objMyHelper.PadQuotes(objEncoder.Encrypt(Request.Form("txtPassword"))) + "', FirstName = '" + _
		objMyHelper.PadQuotes(Request.Form("txtFirstName")) + "', LastName = '" + _
		objMyHelper.PadQuotes(Request.Form("txtLastName")) + "', Email = '" + _
		objMyHelper.PadQuotes(Request.Form("txtEmail")) + "', IsAdmin = " & _
		objMyHelper.GetZeroIfEmpty(Request.Form("chkIsAdmin"))

		sSql = sSql + " WHERE UserId = " + Me.iUserId

		objMyHelper.ExecuteCommand(sSql)

		UpdateUserRole()

		GetUser()

		Me.sMsg = Request.Form("txtUserName") + " is updated."

	End Sub

	''' <summary>
	''' Blank input gives the SQL keyword null wrapped in spaces, for direct use in a statement;
	''' other input is returned unchanged.
	''' </summary>
	Private Function GetNullIfEmpty(ByVal sValue As String)
		If Trim(sValue) = "" Then
			Return " null "
		End If
		Return sValue
	End Function

	''' <summary>
	''' Replaces the user's roles as a whole: it deletes all of the user's UserRole rows, then
	''' inserts one per valid id posted in selSelected.
	''' </summary>
	Private Sub UpdateUserRole()
		Dim sSql As String
		ExecuteSql("DELETE FROM UserRole WHERE UserId = " + Me.iUserId)

		Dim sRoleId As String
		Dim i As Integer
		If Not Request.Form.GetValues("selSelected") Is Nothing Then
			For i = 1 To Request.Form.GetValues("selSelected").Length
				sRoleId = GetSafeId(Request.Form.GetValues("selSelected").GetValue(i - 1))
				If sRoleId <> "" Then
					sSql = "INSERT INTO UserRole(RoleId, UserId) VALUES(" + sRoleId + ", " + Me.iUserId + ")"
					ExecuteSql(sSql)
				End If
			Next
		End If

	End Sub

	''' <summary>
	''' Each call overwrites sMsg, so after several deletes the message reflects only the last one.
	''' </summary>
	Private Sub DeleteUser(ByVal iUserId As String)
		Try
			Dim sSql As String
			sSql = "Delete FROM AppUser Where UserId = " + iUserId
			ExecuteSql(sSql)
			Me.sMsg = "User is deleted."

		Catch ex As Exception
			Me.sMsg = "User could not be deleted. " + ex.Message
		End Try

	End Sub

	'OPTION SELECT []******************************************************
	Public Function GetSelect(ByRef sSql As String, ByRef selectedItem As String) As String
		Dim objMyHelper As New Helper(Me.Application)
		Return objMyHelper.GetSelect(sSql, selectedItem)
	End Function

	Private Sub ExecuteSql(ByVal sSql As String)
		Dim objMyHelper As New Helper(Me.Application)
		objMyHelper.ExecuteCommand(sSql)
	End Sub

	''' <summary>
	''' An empty id becomes "0" so the query stays well formed. The query returns the roles this
	''' user belongs to, sorted by name.
	''' </summary>
	Public Function GetSelectedRolesSelect() As String
		If Me.iUserId = "" Then
			Me.iUserId = "0"
		End If

		Dim sSql As String
		sSql = "SELECT r.RoleId, r.RoleName FROM UserRole u INNER JOIN Role r ON u.RoleId = r.RoleId WHERE u.UserId = " & Me.iUserId & " order by 2"

		Return GetSelect(sSql, "")

	End Function

	''' <summary>
	''' The left join with the user id inside the join condition keeps roles with no row for this
	''' user, which are the roles still available.
	''' </summary>
	Public Function GetAvailableRolesSelect() As String
		If Me.iUserId = "" Then
			Me.iUserId = "0"
		End If

		Dim sSql As String
		sSql = "SELECT r.RoleId, r.RoleName FROM Role r LEFT JOIN UserRole u ON u.RoleId = r.RoleId and u.UserId = " & Me.iUserId + " Where u.RoleId is null order by 2"

		Return GetSelect(sSql, "")

	End Function

	''' <summary>
	''' Returns the name of a role as one scalar value.
	''' </summary>
	Private Function GetRoleName(ByRef sRoleId As String) As String
		Dim sSql As String
		sSql = "SELECT RoleName From Role Where RoleId = " & sRoleId
		Dim objMyHelper As New Helper(Me.Application)
		Return objMyHelper.GetSingleSqlValue(sSql)
	End Function

	''' <summary>
	''' Returns the option attribute text "selected" when both values match exactly; otherwise
	''' returns "".
	''' </summary>
	Public Function GetSelected(ByRef sValue1 As String, ByRef sValue2 As String) As String
		If sValue1 = sValue2 Then
			Return "selected"
		End If
		Return ""
	End Function

	''' <summary>
	''' Removes CR+LF pairs, lone CRs and double quotes, so the message can sit inside a
	''' double-quoted script string.
	''' </summary>
	Public Function FormatMsg(ByVal s As String) As String
		s = Replace(s, vbCrLf, "")
		s = Replace(s, vbCr, "")
		s = Replace(s, """", "")
		Return s

	End Function

End Class

''' <summary>
''' Password change page: the user names the account, proves the current password, and the new
''' password is stored encrypted. Page_Load acts only when the change button is posted. sSuccess and
''' sMsg report the outcome to the markup.
''' </summary>
Public Class changePassword
	Inherits RpBase

#Region " Web Form Designer Generated Code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		InitializeComponent()
	End Sub

#End Region

	Public sMsg As String
	''' <summary>
	''' Set to "1" only after a password has been changed; the constructor starts it as "".
	''' </summary>
	Public sSuccess As String

	Sub New()
		sSuccess = ""
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Response.Expires = 0

		If Request.Form("btnChange") <> "" Then
			UpdatePassword()
		End If
	End Sub

	''' <summary>
	''' Finds the account by name, decrypts its stored password and compares it with the typed one
	''' after trimming both. The id is set only on a match. An unknown name and a wrong password
	''' both leave the id "" and give the same message, and the update runs only for a matched id.
	''' </summary>
	Private Sub UpdatePassword()
		Dim iUserId As String = ""

		Dim sSql As String
		Dim objDataReader As OleDb.OleDbDataReader
		Dim sUserName As String = Request.Form("txtUserName")
		Dim sCurrentPassword As String = Request.Form("txtPassword")
		Dim sNewPassword As String = Request.Form("txtNewPassword1")
		Dim sPassword As String = ""
		Dim sDecryptedPassword As String

		Dim objEncoder As New Encoder
		Dim objMyHelper As New Helper(Me.Application)

		sSql = "SELECT UserId, Password FROM AppUser WHERE UserName = '" + objMyHelper.PadQuotes(sUserName) + "'"
		objDataReader = objMyHelper.GetDataReader(sSql)

		If objDataReader.Read Then
			sPassword = objDataReader.GetValue(objDataReader.GetOrdinal("Password")) & ""
			sDecryptedPassword = objEncoder.Decrypt(sPassword)
			' The comparison uses trimmed text, so a stored "abc " matches a typed " abc".
			If Trim(sDecryptedPassword) = Trim(sCurrentPassword) Then
				iUserId = objDataReader.GetValue(objDataReader.GetOrdinal("UserId"))
			End If

		Else
			Me.sMsg = "User cannot be authenticated."
		End If

		' The reader is closed before the update runs on the same helper.
		objDataReader.Close()

		If iUserId = "" Then
			Me.sMsg = "User cannot be authenticated."
		Else
			sSql = "UPDATE AppUser SET Password = '" + objMyHelper.PadQuotes(objEncoder.Encrypt(sNewPassword)) + "' WHERE UserId = " + iUserId
			objMyHelper.ExecuteCommand(sSql)
			Me.sSuccess = "1"
			Me.sMsg = "Password is changed."
		End If

	End Sub

End Class
