<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewCheckConstraints" %>
<html>
<head><title>Check Constraints</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script src="tables.js"></script>
<script>
var sConnectionId = "<%= sConnectionId %>", sDb = "<%= HttpUtility.JavaScriptStringEncode(sDatabaseName) %>", sDbName = "<%= sDbName %>";
var sTable = Pad("<%= HttpUtility.JavaScriptStringEncode(Request.QueryString["table"]) %>", sDbName, sDb);
function Delete(i) {
    var sSql = "ALTER TABLE " + sTable + " DROP CONSTRAINT " + Quote(Text("dtName" + i), sDbName);
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
// Access keeps validation rules on the fields (the form below posts them back); other servers have no such form.
function OnLoad() {
    if (sDbName != "JET") document.getElementById("divJet").style.display = "none";
}
</script>
</head>
<body onload="OnLoad()">
<form name="form1" method="post">
<p class="ReportTitle"><a href="viewTable.aspx?<%= "connectionId=" + Server.UrlEncode(sConnectionId) + "&db=" + Server.UrlEncode(sDatabaseName) + "&table=" + Server.UrlEncode(Request.QueryString["table"] + "") %>"><%= Server.HtmlEncode(sTableName) %></a> Check Constraints</p>
<% GetTable(); %>
<div id="divJet">
<p>Validation Rule</p>
<table>
<tr><td>Column</td><td><select name="selColumnName">
<%= GetColumnSelect() %></select></td></tr>
<tr><td>Validation Rule</td><td><input name="txtValidationRule" size="60"></td></tr>
<tr><td>Validation Text</td><td><input name="txtValidationText" size="60"></td></tr>
<tr><td></td><td><input type="submit" name="btnCreate" value="Save"></td></tr>
</table>
</div>
</form>
</body>
</html>
