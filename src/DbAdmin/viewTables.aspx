<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.DbAdminViewTables" %>
<html>
<head><title>Tables</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
function Delete(i) {
    var sSql = "DROP TABLE " + Pad(Text("dtName" + i), sDbName, sDb);
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
</script>
</head>
<body>
<p class="ReportTitle">Tables <%= Server.HtmlEncode(sDatabaseName) %></p>
<p><a href="addTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>">New Table</a>
| <a href="javascript:SaveAsExcel('tblSpace', 'Tables')">Save as Excel</a></p>
<% GetTable(); %>
</body>
</html>
