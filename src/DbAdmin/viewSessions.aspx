<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewSessions" %>
<html>
<head><title>Sessions</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(sId) {
    var sDbName = "<%= sDbName %>";
    var sSql = "KILL " + sId.trim();
    if (sDbName == "ORA") sSql = "ALTER SYSTEM KILL SESSION '" + sId + "'";
    if (!confirm("Kill session " + sId + "?")) return;
    RunSql(sSql, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<form name="form1" method="post">
<p class="ReportTitle">Sessions <%= Server.HtmlEncode(sDatabaseName) %></p>
<%= GetTable() %>
</form>
</body>
</html>
