<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.addSp" %>
<html>
<head><title>New Procedure</title>
<link rel="stylesheet" href="../styles.css">
<script>
function FrameLoaded(s) {
    if (s == "1") location = "viewSPs.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>";
    else alert(s);
}
</script>
<script src="dbadmin.js"></script>
<script>
var oTemplates = {
    "SQL": "CREATE PROCEDURE dbo.NewProcedure\nAS\nBEGIN\n    SET NOCOUNT ON\nEND\n",
    "MySql": "CREATE PROCEDURE NewProcedure()\nBEGIN\n    SELECT 1;\nEND\n",
    "ORA": "CREATE OR REPLACE PROCEDURE <%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>.NewProcedure\nAS\nBEGIN\n    NULL;\nEND;\n",
    "DB2": "CREATE PROCEDURE NewProcedure()\nLANGUAGE SQL\nBEGIN\nEND\n"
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
<p class="ReportTitle">New Procedure <%= Server.HtmlEncode(sDatabaseName) %></p>
<textarea name="txtSql" rows="25" cols="100"></textarea><br>
<input type="button" value="Create" onclick="Run()">
</form>
</body>
</html>
