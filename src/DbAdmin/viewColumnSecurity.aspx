<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewColumnSecurity" %>
<html>
<head><title>Column Permissions</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
function Delete(i) {
    var sDbName = "<%= sDbName %>";
    var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(sTableName) %>", sDbName, "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
    var sColumn = Quote("<%= HttpUtility.JavaScriptStringEncode(sColumnName) %>", sDbName);
    // MySql and Oracle rows hold "TYPE ? FROM ...", the others "TYPE ON ? FROM ..."
    var sObject = (sDbName == "MySql" || sDbName == "ORA") ? "(" + sColumn + ") ON " + sTable : sTable + " (" + sColumn + ")";
    var sSql = "REVOKE " + document.form1["hdnDel" + i].value.replace("?", function () { return sObject; });
    if (!confirm(sSql)) return;
    RunSql(sSql, "<%= sConnectionId %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<form name="form1" method="post">
<p class="ReportTitle">Permissions of <%= Server.HtmlEncode(sTableName) %>.<%= Server.HtmlEncode(sColumnName) %></p>
<% GetTable(); %>
</form>
</body>
</html>
