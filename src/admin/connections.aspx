<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.connections" %>
<html>
<head><title>DB Admin - Connections</title>
<link rel="stylesheet" href="../styles.css">
<script>
function SelectConnection(id) {
  document.form1.hdnConnectionId.value = id;
  document.form1.submit();
}

function MoveOptions(oFrom, oTo) {
  for (var i = oFrom.options.length - 1; i >= 0; i--) {
    if (oFrom.options[i].selected) oTo.appendChild(oFrom.options[i]);
  }
}

function SelectAll() {
  var aSelects = [document.form1.selSelectedRoles, document.form1.selSelectedUsers];
  for (var j = 0; j < aSelects.length; j++) {
    for (var i = 0; i < aSelects[j].options.length; i++) aSelects[j].options[i].selected = true;
  }
  return true;
}

function TestConnection() {
  document.formTest.hdnConnectionString.value = document.form1.txtConnectionString.value;
  document.formTest.hdnConnectionType.value = document.form1.selConnectionType.value;
  document.formTest.submit();
}

function TestComplete(s) {
  alert(s == "1" ? "Connection succeeded." : s);
}

function OnLoad() {
  var sDBName = "<%= HttpUtility.JavaScriptStringEncode(sDBName) %>";
  if (sDBName != "") document.form1.selDBName.value = sDBName;
  var sMsg = "<%= FormatMsg(sMsg) %>";
  if (sMsg != "") alert(sMsg);
}
</script>
</head>
<body onload="OnLoad()">
<p class="ReportTitle">Connections</p>
<form name="form1" method="post" action="connections.aspx" onsubmit="return SelectAll()">
<table>
<tr><td valign="top" nowrap><%= GetList() %></td>
<td valign="top">
<table>
<tr><td>Name</td><td><input type="text" name="txtConnectionName" size="60" value="<%= Server.HtmlEncode(sConnectionName) %>"></td></tr>
<tr><td>Connection Type</td><td><select name="selConnectionType"><%= GetConnectionTypeSelect() %></select></td></tr>
<tr><td>Database</td><td><select name="selDBName">
<option value="SQL2000">SQL Server 2000</option>
<option value="SQL2005">SQL Server 2005</option>
<option value="MySql">MySql</option>
<option value="ORA">Oracle</option>
<option value="DB2">DB2</option>
<option value="JET">Access (JET)</option>
</select></td></tr>
<tr><td>Connection String</td><td><input type="text" name="txtConnectionString" size="100" value="<%= Server.HtmlEncode(sConnectionString) %>">
<input type="button" value="Test" onclick="TestConnection()"></td></tr>
<tr><td>Schema</td><td><select name="selSchemaName"><option value="0"></option><%= GetSchemaSelect() %></select></td></tr>
<tr><td valign="top">Roles</td><td>
<table><tr>
<td>Available<br><select name="selAvailableRoles" multiple size="6"><%= GetAvailableRolesSelect() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveOptions(document.form1.selAvailableRoles, document.form1.selSelectedRoles)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveOptions(document.form1.selSelectedRoles, document.form1.selAvailableRoles)"></td>
<td>Selected<br><select name="selSelectedRoles" multiple size="6"><%= GetSelectedRolesSelect() %></select></td>
</tr></table></td></tr>
<tr><td valign="top">Users</td><td>
<table><tr>
<td>Available<br><select name="selAvailableUsers" multiple size="6"><%= GetAvailableUsersSelect() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveOptions(document.form1.selAvailableUsers, document.form1.selSelectedUsers)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveOptions(document.form1.selSelectedUsers, document.form1.selAvailableUsers)"></td>
<td>Selected<br><select name="selSelectedUsers" multiple size="6"><%= GetSelectedUsersSelect() %></select></td>
</tr></table></td></tr>
<tr><td></td><td>
<input type="submit" name="btnAdd" value="Add">
<input type="submit" name="btnUpdate" value="Update">
<input type="submit" name="btnDelete" value="Delete" onclick="return confirm('Delete the checked connections?')">
</td></tr>
</table>
</td></tr>
</table>
<input type="hidden" name="hdnConnectionId" value="<%= Server.HtmlEncode(sConnectionId) %>">
</form>
<form name="formTest" method="post" action="connectiontest.aspx" target="frameTest">
<input type="hidden" name="hdnConnectionString">
<input type="hidden" name="hdnConnectionType">
</form>
<iframe name="frameTest" style="display:none"></iframe>
</body>
</html>
