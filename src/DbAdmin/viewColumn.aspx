<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.DbAdminViewColumn" %>
<html>
<head><title>Column</title>
<link rel="stylesheet" href="../styles.css">
<script>
var sTableUrl = "viewTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(Request.QueryString["table"] + "") %>";
function FrameLoaded(s) {
    if (s == "1") location = sTableUrl; else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["table"]) %>", sDbName, sDb);
var bNew = "<%= HttpUtility.JavaScriptStringEncode(sColumnName) %>" == "";
// prime: the table's key column count, as the table page's links pass it; a key can be added only to a table without one.
var iPrime = parseInt("<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["prime"]) %>") || 0;

// ALTER TABLE ... ADD COLUMN for a new column, MODIFY COLUMN (MySql) or ALTER COLUMN for a shown one.
function GetSql() {
    var f = document.form1;
    var sType = f.txtDataType.value;
    if (/^(decimal|numeric)$/i.test(sType)) sType += "(" + f.txtPrecision.value + "," + f.txtScale.value + ")";
    else if (/char|binary/i.test(sType) && f.txtSize.value != "") sType += "(" + f.txtSize.value + ")";
    var sDef = Quote(f.txtColumnName.value, sDbName) + " " + sType + (f.chkNulls.checked ? " NULL" : " NOT NULL");
    if (f.txtDefault.value != "" && (bNew || sDbName == "MySql")) sDef += " DEFAULT " + f.txtDefault.value;
    if (f.chkAuto.checked && sDbName == "MySql") sDef += " AUTO_INCREMENT";
    if (f.chkAuto.checked && bNew && sDbName.substring(0, 3) == "SQL") sDef += " IDENTITY(1,1)";
    if (f.chkKey.checked && bNew) sDef += " PRIMARY KEY";
    if (bNew) return "ALTER TABLE " + sTable + " ADD " + (sDbName.substring(0, 3) == "SQL" ? "" : "COLUMN ") + sDef;
    return "ALTER TABLE " + sTable + (sDbName == "MySql" ? " MODIFY COLUMN " : " ALTER COLUMN ") + sDef;
}
function Save() {
    RunSql(GetSql(), sConnectionId, sDb);
}
function OnLoad() {
    var f = document.form1;
    f.txtColumnName.readOnly = !bNew;
    f.chkKey.disabled = !bNew || iPrime > 0;
}
</script>
</head>
<body onload="OnLoad()">
<form name="form1" onsubmit="Save(); return false;">
<p class="ReportTitle"><a href="viewTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(Request.QueryString["table"] + "") %>"><%= Server.HtmlEncode(sTableName) %></a> . <%= Server.HtmlEncode(sColumnName) %></p>
<p><a href="viewColumnSecurity.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(Request.QueryString["table"] + "") %>&column=<%= Server.UrlEncode(sColumnName) %>">Permissions</a>
| <a href="viewStatistics.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(Request.QueryString["table"] + "") %>&column=<%= Server.UrlEncode(sColumnName) %>">Statistics</a></p>
<table>
<tr><td>Name</td><td><input name="txtColumnName" value="<%= Server.HtmlEncode(sColumnName) %>"></td></tr>
<tr><td>Data Type</td><td><input name="txtDataType" value="<%= Server.HtmlEncode(sDataType) %>"></td></tr>
<tr><td>Size</td><td><input name="txtSize" value="<%= Server.HtmlEncode(sColumnSize) %>" size="6"></td></tr>
<tr><td>Precision</td><td><input name="txtPrecision" value="<%= Server.HtmlEncode(sPrecision) %>" size="6"></td></tr>
<tr><td>Scale</td><td><input name="txtScale" value="<%= Server.HtmlEncode(sScale) %>" size="6"></td></tr>
<tr><td>Default</td><td><input name="txtDefault" value="<%= Server.HtmlEncode(sDefaultValue) %>"></td></tr>
<tr><td>Nulls</td><td><input type="checkbox" name="chkNulls" <%= bAllowDBNull ? "checked" : "" %>></td></tr>
<tr><td>Key</td><td><input type="checkbox" name="chkKey" <%= bIsKey ? "checked" : "" %>></td></tr>
<tr><td>Auto Increment</td><td><input type="checkbox" name="chkAuto" <%= bIsAutoIncrement ? "checked" : "" %>></td></tr>
<tr><td></td><td><input type="button" value="Save" onclick="Save()"></td></tr>
</table>
</form>
</body>
</html>
