<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addIndex" %>
<html>
<head><title>New Index</title>
<link rel="stylesheet" href="../styles.css">
<script>
function FrameLoaded(s) {
    if (s == "1") location = "viewTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(Request.QueryString["table"] + "") %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["table"]) %>", sDbName, sDb);
// CREATE [UNIQUE] INDEX name ON table (the chosen columns, in list order)
function Create() {
    var f = document.form1;
    var aColumns = [];
    for (var i = 0; i < f.selColumns.options.length; i++) {
        if (f.selColumns.options[i].selected) aColumns.push(Quote(f.selColumns.options[i].value, sDbName));
    }
    var sSql = "CREATE " + (f.chkUnique.checked ? "UNIQUE " : "") + "INDEX " + Quote(f.txtIndexName.value, sDbName) +
        " ON " + sTable + " (" + aColumns.join(", ") + ")";
    RunSql(sSql, sConnectionId, sDb);
}
</script>
</head>
<body>
<form name="form1" onsubmit="Create(); return false;">
<p class="ReportTitle">New Index on <%= Server.HtmlEncode(sTableName) %></p>
<table>
<tr><td>Name</td><td><input name="txtIndexName"></td></tr>
<tr><td>Unique</td><td><input type="checkbox" name="chkUnique"></td></tr>
<tr><td valign="top">Columns</td><td><select name="selColumns" multiple size="10">
<%= GetColumnSelect() %></select></td></tr>
<tr><td></td><td><input type="button" value="Create" onclick="Create()"></td></tr>
</table>
</form>
</body>
</html>
