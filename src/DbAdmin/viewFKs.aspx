<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewFKs" %>
<html>
<head><title>Foreign Keys</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
var sQuery = "connectionId=" + encodeURIComponent(sConnectionId) + "&db=" + encodeURIComponent(sDb);
// Key box n: the other table in dtTable<n>, the constraint in dtFK<n>. A referencing key belongs to the other table.
function ViewTableRef(n) {
    location = "viewFKs.aspx?" + sQuery + "&table=" + encodeURIComponent(Text("dtTable" + n));
}
function KeyTable(n, bReferencing) {
    return Pad(bReferencing ? Text("dtTable" + n) : "<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["table"]) %>", sDbName, sDb);
}
function RunFK(n, bReferencing, sAction) {
    var sSql = "ALTER TABLE " + KeyTable(n, bReferencing) + " " + sAction.replace("?", Quote(Text("dtFK" + n), sDbName));
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
function DeleteFK(n, bReferencing) {
    RunFK(n, bReferencing, sDbName == "MySql" ? "DROP FOREIGN KEY ?" : "DROP CONSTRAINT ?");
}
function EnableFK(n, bReferencing) {
    RunFK(n, bReferencing, sDbName == "ORA" ? "ENABLE CONSTRAINT ?" : sDbName == "DB2" ? "ALTER FOREIGN KEY ? ENFORCED" : "CHECK CONSTRAINT ?");
}
function DisableFK(n, bReferencing) {
    RunFK(n, bReferencing, sDbName == "ORA" ? "DISABLE CONSTRAINT ?" : sDbName == "DB2" ? "ALTER FOREIGN KEY ? NOT ENFORCED" : "NOCHECK CONSTRAINT ?");
}
</script>
</head>
<body>
<form name="form1" method="post">
<p class="ReportTitle"><a href="viewTable.aspx?<%= "connectionId=" + Server.UrlEncode(sConnectionId) + "&db=" + Server.UrlEncode(sDatabaseName) + "&table=" + Server.UrlEncode(Request.QueryString["table"] + "") %>"><%= Server.HtmlEncode(sTableName) %></a> Foreign Keys</p>
<p><a href="addFK.aspx?<%= "connectionId=" + Server.UrlEncode(sConnectionId) + "&db=" + Server.UrlEncode(sDatabaseName) + "&table=" + Server.UrlEncode(Request.QueryString["table"] + "") %>">Add Foreign Key</a></p>
<table cellspacing="10"><tr>
<td valign="top"><%= sReferencedTables %></td>
<td valign="top"><%= GetColumnTable() %></td>
<td valign="top"><%= sReferencingTables %></td>
</tr></table>
</form>
</body>
</html>
