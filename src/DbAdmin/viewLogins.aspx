<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewLogins" %>
<html>
<head><title>Logins</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
// Delete(i) drops the login named in cell dtName<i>, in the statement of the connection's kind.
function Delete(i) {
    var sName = document.getElementById("dtName" + i).textContent.replace(/^\s+|\s+$/g, "");
    var sDbName = "<%= sDbName %>";
    var sSql;
    if (!confirm("Drop login " + sName + "?")) return;
    if (sDbName == "MySql") {
        sSql = "DROP USER '" + sName.replace(/\\/g, "\\\\").replace(/'/g, "''") + "'";
    } else if (sDbName == "ORA") {
        sSql = "DROP USER \"" + sName.replace(/"/g, "\"\"") + "\"";
    } else if (sDbName == "SQL2000") {
        sSql = "exec sp_droplogin N'" + sName.replace(/'/g, "''") + "'";
    } else {
        sSql = "DROP LOGIN [" + sName.replace(/]/g, "]]") + "]";
    }
    RunSql(sSql, "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["db"]) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Logins</p>
<p><a href="addLogin.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&amp;db=<%= Server.UrlEncode(Request.QueryString["db"]) %>">Add Login</a></p>
<% GetTable(); %>
</body>
</html>
