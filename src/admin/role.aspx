<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.role" %>
<html>
<head><title>DB Admin - Roles</title>
<link rel="stylesheet" href="../styles.css">
<script>
function SelectRole(id) {
  document.form1.hdnRoleId.value = id;
  document.form1.submit();
}

function MoveOptions(oFrom, oTo) {
  for (var i = oFrom.options.length - 1; i >= 0; i--) {
    if (oFrom.options[i].selected) oTo.appendChild(oFrom.options[i]);
  }
}

function SelectAll() {
  var oSelect = document.form1.selSelectedUser;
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
<p class="ReportTitle">Roles</p>
<form name="form1" method="post" action="role.aspx" onsubmit="return SelectAll()">
<table>
<tr><td valign="top" nowrap><%= GetRoleList() %></td>
<td valign="top">
<table>
<tr><td>Role Name</td><td><input type="text" name="txtRoleName" value="<%= Server.HtmlEncode(sRoleName) %>"></td></tr>
<tr><td valign="top">Users</td><td>
<table><tr>
<td>Available<br><select name="selAvailableUser" multiple size="8"><%= GetAvailableUsersSelect() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveOptions(document.form1.selAvailableUser, document.form1.selSelectedUser)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveOptions(document.form1.selSelectedUser, document.form1.selAvailableUser)"></td>
<td>Selected<br><select name="selSelectedUser" multiple size="8"><%= GetSelectedUsersSelect() %></select></td>
</tr></table></td></tr>
<tr><td></td><td>
<input type="submit" name="btnAdd" value="Add">
<input type="submit" name="btnUpdate" value="Update">
<input type="submit" name="btnDelete" value="Delete" onclick="return confirm('Delete the checked roles?')">
</td></tr>
</table>
</td></tr>
</table>
<input type="hidden" name="hdnRoleId" value="<%= iRoleId %>">
</form>
</body>
</html>
