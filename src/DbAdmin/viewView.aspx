<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewView" %>
<html>
<head><title>View</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>", sTable = "<%= HttpUtility.JavaScriptStringEncode(sFormattedTable) %>";
var iPrimaryKeyCount = 0;
function Run() {
    RunSql(document.form1.txtSql.value, sConnectionId, sDb);
}
</script>
</head>
<body>
<form name="form1" onsubmit="Run(); return false;">
<p class="ReportTitle">View <%= Server.HtmlEncode(sTableName) %></p>
<p><%= Server.HtmlEncode(sError) %></p>
<textarea name="txtSql" rows="20" cols="100"><%= Server.HtmlEncode(PadEditSql(sViewSql)) %></textarea><br>
<input type="button" value="Execute" onclick="Run()"> (separate batches with GO lines)
<br><br>
<% GetColumnsTable(); %>
<br>
<% GetIndexTable(); %>
</form>
</body>
</html>
