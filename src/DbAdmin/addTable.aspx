<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addTable" %>
<html>
<head><title>New Table</title>
<link rel="stylesheet" href="../styles.css">
<script>
function FrameLoaded(s) {
    if (s == "1") location = "viewTables.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script>
var oTemplates = {
    "SQL": "CREATE TABLE dbo.NewTable (\n    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,\n    Name nvarchar(50) NULL\n)\n",
    "MySql": "CREATE TABLE NewTable (\n    Id int NOT NULL AUTO_INCREMENT PRIMARY KEY,\n    Name varchar(50) NULL\n)\n",
    "ORA": "CREATE TABLE <%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>.NewTable (\n    Id NUMBER(10) NOT NULL PRIMARY KEY,\n    Name VARCHAR2(50) NULL\n)\n",
    "DB2": "CREATE TABLE NewTable (\n    Id INTEGER NOT NULL GENERATED ALWAYS AS IDENTITY PRIMARY KEY,\n    Name VARCHAR(50)\n)\n",
    "JET": "CREATE TABLE NewTable (\n    Id COUNTER PRIMARY KEY,\n    Name TEXT(50)\n)\n"
};
function Load() {
    var sDbName = "<%= sDbName %>";
    document.form1.txtSql.value = oTemplates[sDbName.substring(0, 3) == "SQL" ? "SQL" : sDbName] || "";
}
function Run() {
    RunSql(document.form1.txtSql.value, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body onload="Load()">
<form name="form1" onsubmit="Run(); return false;">
<p class="ReportTitle">New Table <%= Server.HtmlEncode(sDatabaseName) %></p>
<textarea name="txtSql" rows="20" cols="100"></textarea><br>
<input type="button" value="Create" onclick="Run()">
</form>
</body>
</html>
