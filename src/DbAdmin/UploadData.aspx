<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.UploadData" %>
<html>
<head><title>Upload Data</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle">Upload Data into <%= Server.HtmlEncode(sFormattedTable) %></p>
<form id="form1" runat="server" method="post" enctype="multipart/form-data">
<table>
<tr><td>File (.csv, .txt, .xml, .xls)</td><td><input type="file" id="File1" runat="server" size="60"></td></tr>
<tr><td>Field terminator</td><td><select name="selFieldTerm"><option value="c">Comma</option><option value="t">Tab</option></select></td></tr>
<tr><td>First row</td><td><label><input type="checkbox" name="chkTop" value="1"> holds the column names</label></td></tr>
<tr><td>Truncate</td><td><label><input type="checkbox" name="chkTruncate" value="1"> empty the table first</label></td></tr>
<tr><td>Bulk insert</td><td><label><input type="checkbox" name="chkBulkInsert" value="1"> (SQL Server, CSV)</label></td></tr>
<tr><td>Max errors</td><td><select name="selMaxErrors"><option value="1">1</option><option value="10" selected>10</option><option value="100">100</option><option value="1000">1000</option></select></td></tr>
<tr><td></td><td><input type="submit" value="Upload"></td></tr>
</table>
</form>
<div id="divError" style="white-space: pre-wrap"><%= Server.HtmlEncode(sError) %></div>
<p><%= Server.HtmlEncode(sBCPFilePath) %></p>
</body>
</html>
