<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addLogin" %>
<html>
<head><title>Add Login</title>
<link rel="stylesheet" href="../styles.css">
<script>
// Done: back to the list of logins.
function FrameLoaded(s) {
    if (s == "1") location = "viewLogins.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(Request.QueryString["db"]) %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script>
// Creates the login with the CREATE statement of the connection's kind.
function Create() {
    var sName = document.form1.txtLoginName.value;
    var sPassword = document.form1.txtPassword.value;
    var sDbName = "<%= sDbName %>";
    var sSql;
    if (sDbName == "MySql") {
        sSql = "CREATE USER '" + sName.replace(/\\/g, "\\\\").replace(/'/g, "''") + "' IDENTIFIED BY '" +
            sPassword.replace(/\\/g, "\\\\").replace(/'/g, "''") + "'";
    } else if (sDbName == "ORA") {
        sSql = "CREATE USER \"" + sName.replace(/"/g, "\"\"") + "\" IDENTIFIED BY \"" + sPassword.replace(/"/g, "\"\"") + "\"";
    } else if (sDbName == "SQL2000") {
        sSql = "exec sp_addlogin N'" + sName.replace(/'/g, "''") + "', N'" + sPassword.replace(/'/g, "''") + "'";
    } else {
        sSql = "CREATE LOGIN [" + sName.replace(/]/g, "]]") + "] WITH PASSWORD = N'" + sPassword.replace(/'/g, "''") + "'";
    }
    RunSql(sSql, "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["db"]) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Add Login</p>
<form name="form1" onsubmit="Create(); return false;">
<table>
<tr><td>Login Name</td><td><input type="text" name="txtLoginName"></td></tr>
<tr><td>Password</td><td><input type="password" name="txtPassword"></td></tr>
<tr><td></td><td><input type="button" value="Create" onclick="Create()"></td></tr>
</table>
</form>
</body>
</html>
