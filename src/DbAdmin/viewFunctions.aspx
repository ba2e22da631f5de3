<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewFunctions" %>
<html>
<head><title>Functions</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(i) {
    var sName = GetRowName(i);
    if (!confirm("Drop function " + sName + "?")) return;
    RunSql("DROP FUNCTION " + Pad(sName, "<%= sDbName %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>"), "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Functions <%= Server.HtmlEncode(sDatabaseName) %></p>
<% GetTable(); %>
</body>
</html>
