<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addDatabase" %>
<html>
<head><title>Add Database</title>
<link rel="stylesheet" href="../styles.css">
<script>
function FrameLoaded(s) {
    if (s == "1") location = "viewDatabases.aspx?connectionId=<%= HttpUtility.JavaScriptStringEncode(Server.UrlEncode(sConnectionId)) %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script>
function Create() {
    var sName = document.form1.txtDatabaseName.value.replace(/^\s+|\s+$/g, "");
    if (sName == "") return;
    var sSql = ("<%= sDbName %>" == "MySql") ? "CREATE DATABASE `" + sName.replace(/`/g, "``") + "`"
        : "CREATE DATABASE [" + sName.replace(/]/g, "]]") + "]";
    RunSql(sSql, "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "");
}
</script>
</head>
<body>
<p class="ReportTitle">Add Database</p>
<form name="form1" onsubmit="Create(); return false;">
Database Name <input type="text" name="txtDatabaseName">
<input type="button" value="Create" onclick="Create()">
</form>
</body>
</html>
