<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewSP" %>
<html>
<head><title>Source</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Run() {
    RunSql(document.form1.txtSql.value, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<form name="form1" onsubmit="Run(); return false;">
<p class="ReportTitle"><%= Server.HtmlEncode(sTableName) %></p>
<p><%= Server.HtmlEncode(sError) %></p>
<textarea name="txtSql" rows="25" cols="100"><%= Server.HtmlEncode(PadEditSql(sViewSql)) %></textarea><br>
<input type="button" value="Execute" onclick="Run()"> (separate batches with GO lines)
<a href="viewProcedureSecurity.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>&type=<%= Server.UrlEncode(Request.QueryString["type"] + "") %>">Permissions</a>
</form>
</body>
</html>
