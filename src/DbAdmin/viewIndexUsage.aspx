<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewIndexUsage" %>
<html>
<head><title>Index Usage</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
// The row's cells: TABLE_NAME (schema.table on SQL Server), INDEX_NAME.
function RowText(oElement, i) {
    while (oElement.tagName != "TR") oElement = oElement.parentNode;
    var o = oElement.cells[i];
    return (o.innerText || o.textContent).replace(/^\s+|\s+$/g, "");
}
function DeleteRow(oImg) {
    var sIndex = RowText(oImg, 1);
    var sSql = (sDbName == "ORA") ? "DROP INDEX " + Pad(sIndex, sDbName, sDb)
        : "DROP INDEX " + Quote(sIndex, sDbName) + " ON " + Pad(RowText(oImg, 0), sDbName, sDb);
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
// Oracle: MONITORING YES/NO turns index usage monitoring on or off.
function EnableRow(oLink, sValue) {
    var sSql = "ALTER INDEX " + Pad(RowText(oLink, 1), sDbName, sDb) + (sValue == "YES" ? " MONITORING USAGE" : " NOMONITORING USAGE");
    RunSql(sSql, sConnectionId, sDb);
}
</script>
</head>
<body>
<form name="form1" method="post">
<input type="hidden" name="hdnSort" value="<%= Server.HtmlEncode(Request.Form["hdnSort"] + "") %>">
<p class="ReportTitle">Index Usage <%= Server.HtmlEncode(sDatabaseName) %></p>
<%= GetTable() %>
</form>
</body>
</html>
