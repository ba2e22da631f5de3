<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewStatistics" %>
<html>
<head><title>Statistics</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["table"]) %>", sDbName, sDb);
// SQL Server: the statistic named in row i (cell dtName<i>).
function Auto(i, bOn) {
    RunSql("EXEC sp_autostats '" + sTable.replace(/'/g, "''") + "', '" + (bOn ? "OFF" : "ON") + "', " + Quote(Text("dtName" + i), sDbName), sConnectionId, sDb);
}
function Update(i) {
    RunSql("UPDATE STATISTICS " + sTable + " " + Quote(Text("dtName" + i), sDbName), sConnectionId, sDb);
}
function Delete(i) {
    var sSql = "DROP STATISTICS " + sTable + "." + Quote(Text("dtName" + i), sDbName);
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
</script>
</head>
<body>
<p class="ReportTitle"><a href="viewTable.aspx?<%= "connectionId=" + Server.UrlEncode(sConnectionId) + "&db=" + Server.UrlEncode(sDatabaseName) + "&table=" + Server.UrlEncode(sTableName) %>"><%= Server.HtmlEncode(sTableName) %></a> Statistics <%= Server.HtmlEncode(Request.QueryString["column"] + "") %></p>
<% GetTable(); %>
</body>
</html>
