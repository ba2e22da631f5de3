<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="DbAdmin.Execute" %>
<html>
<head><title>Execute SQL</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Run() {
    document.getElementById("divResult").innerHTML = "Running...";
    RunSql(document.form1.txtSql.value, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
function FrameLoaded(s) {
    document.getElementById("divResult").innerText = (s == "1") ? "Command(s) completed successfully." : s;
}
</script>
</head>
<body>
<form name="form1" onsubmit="Run(); return false;">
<p class="ReportTitle">Execute SQL <%= Server.HtmlEncode(sDatabaseName) %></p>
<textarea name="txtSql" rows="20" cols="100"></textarea><br>
<input type="button" value="Execute" onclick="Run()"> (separate batches with GO lines)
<div id="divResult"></div>
</form>
</body>
</html>
