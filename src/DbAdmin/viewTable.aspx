<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.DbAdminViewTable" %>
<html>
<head><title>Table</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>", sTable = "<%= HttpUtility.JavaScriptStringEncode(sFormattedTable) %>";
var sQuery = "connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>";
var iPrimaryKeyCount = 0;
function Delete(i) {
    var sSql = "ALTER TABLE " + sTable + " DROP COLUMN " + Quote(Text("dtName" + i), sDbName);
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
// The column form for a new column; prime is the table's key column count.
function AddColumn() {
    location = "viewColumn.aspx?" + sQuery + "&prime=" + iPrimaryKeyCount;
}
function ColumnSecurity() {
    location = "viewColumnSecurity.aspx?" + sQuery + "&column=" + encodeURIComponent(document.form1.selColumn.value);
}
function OnLoad() {
    var oSelect = document.form1.selColumn;
    for (var i = 0; document.getElementById("dtName" + i); i++) oSelect.options[i] = new Option(Text("dtName" + i));
}
</script>
</head>
<body onload="OnLoad()">
<form name="form1" method="post">
<p class="ReportTitle">Table <%= Server.HtmlEncode(sTableName) %></p>
<p><a href="javascript:AddColumn()">Add Column</a>
| <a href="addIndex.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Add Index</a>
| <a href="addFK.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Add Foreign Key</a>
| <a href="viewFKs.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Foreign Keys</a>
| <a href="viewCheckConstraints.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Check Constraints</a>
| <a href="viewStatistics.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Statistics</a>
<br><a href="viewSecurity.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Permissions</a>
| <a href="javascript:ColumnSecurity()">Column Permissions</a> <select name="selColumn"></select>
| <a href="ExportTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Export</a>
| <a href="UploadData.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>">Upload</a>
| <a href="../DbAnalyzer/viewTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>" target="ifrProfile">Column Profile</a></p>
<% GetColumnsTable(); %>
<br>
<% GetIndexTable(); %>
</form>
<iframe name="ifrProfile" src="about:blank" width="100%" height="400" frameborder="0"></iframe>
</body>
</html>
