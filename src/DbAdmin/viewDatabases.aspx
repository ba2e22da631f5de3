<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewDatabases" %>
<html>
<head><title>Databases</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
// Delete(i) drops the database named in cell dtName<i>.
function Delete(i) {
    var sName = document.getElementById("dtName" + i).textContent.replace(/^\s+|\s+$/g, "");
    if (!confirm("Drop database " + sName + "?")) return;
    var sSql = ("<%= sDbName %>" == "MySql") ? "DROP DATABASE `" + sName.replace(/`/g, "``") + "`"
        : "DROP DATABASE [" + sName.replace(/]/g, "]]") + "]";
    RunSql(sSql, "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "");
}
</script>
</head>
<body>
<p class="ReportTitle">Databases</p>
<p><a href="addDatabase.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>">Add Database</a></p>
<% GetTable(); %>
</body>
</html>
