<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewSecurity" %>
<html>
<head><title>Table Permissions</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(i) {
    var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(sTableName) %>", "<%= sDbName %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
    var sSql = "REVOKE " + document.form1["hdnDel" + i].value.replace("?", function () { return sTable; });
    if (!confirm(sSql)) return;
    RunSql(sSql, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<form name="form1" method="post">
<p class="ReportTitle">Permissions of <%= Server.HtmlEncode(sTableName) %></p>
<% GetTable(); %>
</form>
</body>
</html>
