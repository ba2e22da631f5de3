<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewRoles" %>
<html>
<head><title>Roles</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
// Delete(i) is offered on DB2 rows: drops the role named in cell dtName<i>.
function Delete(i) {
    var sRole = document.getElementById("dtName" + i).textContent.replace(/^\s+|\s+$/g, "");
    if (!confirm("Drop role " + sRole + "?")) return;
    RunSql("DROP ROLE \"" + sRole.replace(/"/g, "\"\"") + "\"", "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>",
        "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
}
</script>
</head>
<body>
<p class="ReportTitle">Roles <%= Server.HtmlEncode(sDatabaseName) %></p>
<% GetTable(); %>
</body>
</html>
