<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewViews" %>
<html>
<head><title>Views</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
function Delete(i) {
    var sSql = "DROP VIEW " + Pad(Text("dtName" + i), sDbName, sDb);
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
</script>
</head>
<body>
<p class="ReportTitle">Views <%= Server.HtmlEncode(sDatabaseName) %></p>
<% GetViewsTable(); %>
</body>
</html>
