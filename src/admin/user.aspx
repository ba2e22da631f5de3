<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.user" %>
<html>
<head><title>DB Admin - Users</title>
<link rel="stylesheet" href="../styles.css">
<script>
function SelectUser(id) {
  document.form1.hdnUserId.value = id;
  document.form1.submit();
}

function MoveOptions(oFrom, oTo) {
  for (var i = oFrom.options.length - 1; i >= 0; i--) {
    if (oFrom.options[i].selected) oTo.appendChild(oFrom.options[i]);
  }
}

function SelectAll() {
  var oSelect = document.form1.selSelected;
  for (var i = 0; i < oSelect.options.length; i++) oSelect.options[i].selected = true;
  return true;
}

function OnLoad() {
  var sMsg = "<%= FormatMsg(sMsg) %>";
  if (sMsg != "") alert(sMsg);
}
</script>
</head>
<body onload="OnLoad()">
<p class="ReportTitle">Users</p>
<form name="form1" method="post" action="user.aspx" onsubmit="return SelectAll()">
<table>
<tr><td valign="top" nowrap><%= GetUserList() %></td>
<td valign="top">
<table>
<tr><td>User Name</td><td><input type="text" name="txtUserName" value="<%= Server.HtmlEncode(sUserName) %>"></td></tr>
<tr><td>Password</td><td><input type="password" name="txtPassword" value="<%= Server.HtmlEncode(sPassword) %>"></td></tr>
<tr><td>First Name</td><td><input type="text" name="txtFirstName" value="<%= Server.HtmlEncode(sFirstName) %>"></td></tr>
<tr><td>Last Name</td><td><input type="text" name="txtLastName" value="<%= Server.HtmlEncode(sLastName) %>"></td></tr>
<tr><td>E-mail</td><td><input type="text" name="txtEmail" size="40" value="<%= Server.HtmlEncode(sEmail) %>"></td></tr>
<tr><td>Administrator</td><td><input type="checkbox" name="chkIsAdmin" value="1" <%= sIsAdmin %>></td></tr>
<tr><td valign="top">Roles</td><td>
<table><tr>
<td>Available<br><select name="selAvailable" multiple size="6"><%= GetAvailableRolesSelect() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveOptions(document.form1.selAvailable, document.form1.selSelected)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveOptions(document.form1.selSelected, document.form1.selAvailable)"></td>
<td>Selected<br><select name="selSelected" multiple size="6"><%= GetSelectedRolesSelect() %></select></td>
</tr></table></td></tr>
<tr><td></td><td>
<input type="submit" name="btnAction" value="Add">
<input type="submit" name="btnAction" value="Update">
<input type="submit" name="btnAction" value="Delete" onclick="return confirm('Delete the checked users?')">
</td></tr>
</table>
</td></tr>
</table>
<input type="hidden" name="hdnUserId" value="<%= iUserId %>">
</form>
</body>
</html>
