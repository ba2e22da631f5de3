<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewProcedureSecurity" %>
<html>
<head><title>Procedure Permissions</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(i) {
    var sName = Pad("<%= HttpUtility.JavaScriptStringEncode(sTableName) %>", "<%= sDbName %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
    var sSql = "REVOKE " + document.form1["hdnDel" + i].value.replace("?", function () { return sName; });
    if (!confirm(sSql)) return;
    RunSql(sSql, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<form name="form1" method="post">
<p class="ReportTitle">Permissions of <%= Server.HtmlEncode(sTableName) %></p>
<p><a href="viewProcedure.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&sp=<%= Server.UrlEncode(sTableName) %>&type=<%= Server.UrlEncode(sType) %>">Source</a></p>
<% GetTable(); %>
</form>
</body>
</html>
