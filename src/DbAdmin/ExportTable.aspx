<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.ExportTable" %>
<html>
<head><title>Export Table</title>
<link rel="stylesheet" href="../styles.css">
<script>
// The page is opened as ExportTable.aspx?connectionId=&db=&table=; the form posts back to that URL (db in its query string).
function QueryValue(sName) {
    return new URLSearchParams(location.search).get(sName) || "";
}
function OnLoad() {
    document.getElementById("spnTable").innerText = QueryValue("table");
}
function Export() {
    var f = document.form1;
    for (var i = 0; i < f.radExportMode.length; i++) {
        if (f.radExportMode[i].checked) f.hdnExportMode.value = f.radExportMode[i].value;
    }
    f.hdnTable.value = QueryValue("table");
    f.hdnConnectionId.value = QueryValue("connectionId");
    f.hdnCsvTop.value = f.chkCsvTop.checked ? "1" : "";
    f.hdnCsvFieldTerm.value = f.selCsvFieldTerm.value;
    f.hdnCsvLineTerm.value = f.selCsvLineTerm.value;
    f.submit();
}
</script>
</head>
<body onload="OnLoad()">
<p class="ReportTitle">Export Table <span id="spnTable"></span></p>
<form name="form1" method="post">
<input type="hidden" name="hdnTable">
<input type="hidden" name="hdnConnectionId">
<input type="hidden" name="hdnExportMode">
<input type="hidden" name="hdnCsvTop">
<input type="hidden" name="hdnCsvFieldTerm">
<input type="hidden" name="hdnCsvLineTerm">
<table>
<tr><td valign="top">Format</td><td>
<label><input type="radio" name="radExportMode" value="csv" checked> Text (CSV)</label><br>
<label><input type="radio" name="radExportMode" value="xls"> Excel</label><br>
<label><input type="radio" name="radExportMode" value="htm"> HTML</label><br>
<label><input type="radio" name="radExportMode" value="xml"> XML</label><br>
<label><input type="radio" name="radExportMode" value="sql"> SQL INSERT statements</label>
</td></tr>
<tr><td>Header row</td><td><input type="checkbox" name="chkCsvTop" checked> (CSV: column names in the first line)</td></tr>
<tr><td>Field terminator</td><td><select name="selCsvFieldTerm"><option value="c">Comma</option><option value="t">Tab</option></select></td></tr>
<tr><td>Line terminator</td><td><select name="selCsvLineTerm"><option value="CrLf">CR LF</option><option value="Cr">CR</option><option value="Lf">LF</option></select></td></tr>
<tr><td></td><td><input type="button" value="Export" onclick="Export()"></td></tr>
</table>
</form>
</body>
</html>
