<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewUsers" %>
<html>
<head><title>Users</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
// Delete(i) is offered on SQL Server rows: the user's name is the text of cell dtName<i>.
function Delete(i) {
    var sUser = document.getElementById("dtName" + i).textContent.replace(/^\s+|\s+$/g, "");
    if (!confirm("Drop user " + sUser + "?")) return;
    var sSql = ("<%= sDbName %>" == "SQL2000") ? "exec sp_revokedbaccess N'" + sUser.replace(/'/g, "''") + "'"
        : "DROP USER [" + sUser.replace(/]/g, "]]") + "]";
    RunSql(sSql, "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Users <%= Server.HtmlEncode(sDatabaseName) %></p>
<% if (sDbName.StartsWith("SQL")) { %>
<p><a href="addUser.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&amp;db=<%= Server.UrlEncode(sDatabaseName) %>">Add User</a></p>
<% } %>
<% GetTable(); %>
</body>
</html>
