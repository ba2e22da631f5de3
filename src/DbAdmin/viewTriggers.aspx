<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewTriggers" %>
<html>
<head><title>Triggers</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(i) {
    var sName = GetRowName(i);
    if (!confirm("Drop trigger " + sName + "?")) return;
    RunSql("DROP TRIGGER " + Pad(sName, "<%= sDbName %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>"), "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Triggers <%= Server.HtmlEncode(sDatabaseName) %></p>
<% GetTable(); %>
</body>
</html>
