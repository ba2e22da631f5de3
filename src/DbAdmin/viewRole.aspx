<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewRole" %>
<html>
<head><title>Role</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
// Adds or removes the chosen members: role-member procedures on SQL Server, GRANT/REVOKE ROLE on DB2.
function MoveMembers(bAdd) {
    var oSelect = bAdd ? document.form1.selAvailable : document.form1.selSelected;
    var sRole = "<%= HttpUtility.JavaScriptStringEncode(sRole) %>";
    var aSql = [];
    for (var i = 0; i < oSelect.options.length; i++) {
        if (!oSelect.options[i].selected) continue;
        var sMember = oSelect.options[i].value;
        if ("<%= sDbName %>" == "DB2") {
            aSql.push((bAdd ? "GRANT ROLE \"" : "REVOKE ROLE \"") + sRole.replace(/"/g, "\"\"") + (bAdd ? "\" TO USER \"" : "\" FROM USER \"") +
                sMember.replace(/"/g, "\"\"") + "\"");
        } else {
            aSql.push("exec " + (bAdd ? "sp_addrolemember" : "sp_droprolemember") + " N'" + sRole.replace(/'/g, "''") +
                "', N'" + sMember.replace(/'/g, "''") + "'");
        }
    }
    if (aSql.length > 0) {
        RunSql(aSql.join("\r\nGO\r\n"), "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
    }
}
</script>
</head>
<body>
<p class="ReportTitle">Role <%= Server.HtmlEncode(sRole) %></p>
<form name="form1" onsubmit="return false;">
<table>
<tr><td>Users<br><select name="selAvailable" multiple size="10"><%= GetAvailable() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveMembers(true)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveMembers(false)"></td>
<td>Members<br><select name="selSelected" multiple size="10"><%= sSelected %></select></td></tr>
</table>
</form>
</body>
</html>
