<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addUser" %>
<html>
<head><title>Add User</title>
<link rel="stylesheet" href="../styles.css">
<script>
// Done: back to the list of users.
function FrameLoaded(s) {
    if (s == "1") location = "viewUsers.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script>
// Creates the database user for the chosen login (SQL Server).
function Create() {
    var sUser = document.form1.txtUserName.value;
    var sLogin = document.form1.selLogin.value;
    var sSql;
    if ("<%= sDbName %>" == "SQL2000") {
        sSql = "exec sp_grantdbaccess N'" + sLogin.replace(/'/g, "''") + "', N'" + sUser.replace(/'/g, "''") + "'";
    } else {
        sSql = "CREATE USER [" + sUser.replace(/]/g, "]]") + "] FOR LOGIN [" + sLogin.replace(/]/g, "]]") + "]";
    }
    RunSql(sSql, "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Add User <%= Server.HtmlEncode(sDatabaseName) %></p>
<form name="form1" onsubmit="Create(); return false;">
<table>
<tr><td>Login</td><td><select name="selLogin"><%= GetLoginSelect() %></select></td></tr>
<tr><td>User Name</td><td><input type="text" name="txtUserName"></td></tr>
<tr><td></td><td><input type="button" value="Create" onclick="Create()"></td></tr>
</table>
</form>
</body>
</html>
