<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewSPs" %>
<html>
<head><title>Stored Procedures</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(i) {
    var sName = GetRowName(i);
    if (!confirm("Drop procedure " + sName + "?")) return;
    RunSql("DROP PROCEDURE " + Pad(sName, "<%= sDbName %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>"), "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Stored Procedures <%= Server.HtmlEncode(sDatabaseName) %></p>
<p><a href="addSp.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>">New Procedure</a></p>
<% GetTable(); %>
</body>
</html>
