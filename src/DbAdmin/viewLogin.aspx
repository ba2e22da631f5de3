<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewLogin" %>
<html>
<head><title>Login</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
var sDbName = "<%= sDbName %>";
var sLogin = "<%= HttpUtility.JavaScriptStringEncode(sUser) %>";

function Run(aSql) {
    if (aSql.length > 0) {
        RunSql(aSql.join("\r\nGO\r\n"), "<%= HttpUtility.JavaScriptStringEncode(sConnectionId) %>", "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>");
    }
}

// Grants or revokes the chosen roles: server roles on SQL Server, roles on Oracle.
function MoveRoles(bAdd) {
    var oSelect = bAdd ? document.form1.selAvailable : document.form1.selSelected;
    var aSql = [];
    for (var i = 0; i < oSelect.options.length; i++) {
        if (!oSelect.options[i].selected) continue;
        var sRole = oSelect.options[i].value;
        if (sDbName == "ORA") {
            aSql.push((bAdd ? "GRANT \"" : "REVOKE \"") + sRole.replace(/"/g, "\"\"") + (bAdd ? "\" TO \"" : "\" FROM \"") +
                sLogin.replace(/"/g, "\"\"") + "\"");
        } else {
            aSql.push("exec " + (bAdd ? "sp_addsrvrolemember" : "sp_dropsrvrolemember") + " N'" + sLogin.replace(/'/g, "''") +
                "', N'" + sRole.replace(/'/g, "''") + "'");
        }
    }
    Run(aSql);
}

// SQL Server: saves the login's default database and language.
function SaveDefaults() {
    var f = document.form1;
    Run(["exec sp_defaultdb N'" + sLogin.replace(/'/g, "''") + "', N'" + f.selDatabase.value.replace(/'/g, "''") + "'",
        "exec sp_defaultlanguage N'" + sLogin.replace(/'/g, "''") + "', N'" + f.selLanguage.value.replace(/'/g, "''") + "'"]);
}
</script>
</head>
<body>
<p class="ReportTitle">Login <%= Server.HtmlEncode(sUser) %></p>
<form name="form1" onsubmit="return false;">
<% if (sDbName.StartsWith("SQL")) { %>
<table>
<tr><td>Default Database</td><td><select name="selDatabase"><%= GetDatabaseSelect() %></select></td></tr>
<tr><td>Default Language</td><td><select name="selLanguage"><%= GetLanguageSelect() %></select></td></tr>
<tr><td></td><td><input type="button" value="Save" onclick="SaveDefaults()"></td></tr>
</table>
<% } %>
<table>
<tr><td>Available roles<br><select name="selAvailable" multiple size="10"><%= GetAvailable() %></select></td>
<td><input type="button" value="&gt;&gt;" onclick="MoveRoles(true)"><br>
<input type="button" value="&lt;&lt;" onclick="MoveRoles(false)"></td>
<td>Granted roles<br><select name="selSelected" multiple size="10"><%= sSelected %></select></td></tr>
</table>
</form>
</body>
</html>
