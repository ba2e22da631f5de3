<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addFK" %>
<html>
<head><title>New Foreign Key</title>
<link rel="stylesheet" href="../styles.css">
<script>
function FrameLoaded(s) {
    if (s == "1") location = "viewFKs.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(Request.QueryString["table"] + "") %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["table"]) %>", sDbName, sDb);
// The referenced table's columns (getKeyCols=1 XML), its key columns first selected.
function LoadKeyColumns() {
    var f = document.form1;
    var x = new XMLHttpRequest();
    x.open("GET", "addFK.aspx?connectionId=" + encodeURIComponent(sConnectionId) + "&db=" + encodeURIComponent(sDb) +
        "&table=" + encodeURIComponent(f.selRefTable.value) + "&getKeyCols=1", true);
    x.onreadystatechange = function () {
        if (x.readyState != 4) return;
        f.selRefColumn.options.length = 0;
        var aColumns = x.responseXML ? x.responseXML.getElementsByTagName("column") : [];
        for (var i = 0; i < aColumns.length; i++) {
            var sName = aColumns[i].getElementsByTagName("Name")[0].textContent;
            var bKey = aColumns[i].getElementsByTagName("IsKey")[0].textContent == "1";
            f.selRefColumn.options[i] = new Option(sName, sName, bKey, bKey);
        }
    };
    x.send(null);
}
// ALTER TABLE table ADD CONSTRAINT name FOREIGN KEY (column) REFERENCES referenced (column)
function Create() {
    var f = document.form1;
    var sSql = "ALTER TABLE " + sTable + " ADD CONSTRAINT " + Quote(f.txtName.value, sDbName) +
        " FOREIGN KEY (" + Quote(f.selColumn.value, sDbName) + ") REFERENCES " + Pad(f.selRefTable.value, sDbName, sDb) +
        " (" + Quote(f.selRefColumn.value, sDbName) + ")";
    RunSql(sSql, sConnectionId, sDb);
}
</script>
</head>
<body onload="LoadKeyColumns()">
<form name="form1" onsubmit="Create(); return false;">
<p class="ReportTitle">New Foreign Key on <%= Server.HtmlEncode(sTableName) %></p>
<table>
<tr><td>Name</td><td><input name="txtName"></td></tr>
<tr><td>Column</td><td><select name="selColumn">
<%= GetColumnSelect() %></select></td></tr>
<tr><td>Referenced Table</td><td><select name="selRefTable" onchange="LoadKeyColumns()">
<%= GetTableSelect() %></select></td></tr>
<tr><td>Referenced Column</td><td><select name="selRefColumn"></select></td></tr>
<tr><td></td><td><input type="button" value="Create" onclick="Create()"></td></tr>
</table>
</form>
</body>
</html>
