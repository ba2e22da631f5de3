<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewUser" %>
<html>
<head><title>User</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
// SQL Server: moves the chosen roles to or from the user with the role-member procedures.
function MoveRoles(bAdd) {
    var oSelect = bAdd ? document.form1.selAvailable : document.form1.selSelected;
    var sUser = "<%= HttpUtility.JavaScriptStringEncode(sUser) %>".replace(/'/g, "''");
    var aSql = [];
    for (var i = 0; i < oSelect.options.length; i++) {
        if (oSelect.options[i].selected) {
            aSql.push("exec " + (bAdd ? "sp_addrolemember" : "sp_droprolemember") + " N'" +
                oSelect.options[i].value.replace(/'/g, "''") + "', N'" + sUser + "'");
        }
    }
    if (aSql.length > 0) {
        RunSql(aSql.join("\r\nGO\r\n"), "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
    }
}
</script>
</head>
<body>
<p class="ReportTitle">User <%= Server.HtmlEncode(sUser) %></p>
<form name="form1" method="post">
<% if (sDbName == "MySql") { %>
<p>Privileges on <%= Server.HtmlEncode(sDatabaseName) %></p>
<% GetTable_MySql(); %>
<% if (!bMySqlDbAccess) { %>
<p>mysql.db cannot be read: the privileges shown come from INFORMATION_SCHEMA.SCHEMA_PRIVILEGES.</p>
<% } %>
<input type="submit" name="btnUpdate" value="Update">
<% } else if (sDbName.StartsWith("SQL")) { %>
<table>
<tr><td>Available roles<br><select name="selAvailable" multiple size="10"><%= GetAvailable() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveRoles(true)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveRoles(false)"></td>
<td>Member of<br><select name="selSelected" multiple size="10"><%= sSelected %></select></td></tr>
</table>
<% } %>
<p>Object permissions</p>
<% GetSecTables(); %>
</form>
</body>
</html>
