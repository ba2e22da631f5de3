<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewDB" %>
<html>
<head><title>Database</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle">Database <%= Server.HtmlEncode(sDatabaseName) %></p>
<p><a href="Execute.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&amp;db=<%= Server.UrlEncode(sDatabaseName) %>">Execute SQL</a></p>
<table border=1 cellspacing=1>
<tr><th align=left>Size (MB)</th><td><%= nDbSize %></td></tr>
<tr><th align=left>Owner</th><td><%= Server.HtmlEncode(sOwner) %>&nbsp;</td></tr>
<tr class=Shade><th align=left>Created</th><td><%= Server.HtmlEncode(sCreatedDate) %>&nbsp;</td></tr>
<tr><th align=left>Auto Create Statistics</th><td><%= Server.HtmlEncode(sAutoCreateStats) %>&nbsp;</td></tr>
<tr class=Shade><th align=left>Auto Update Statistics</th><td><%= Server.HtmlEncode(sAutoUpdateStats) %>&nbsp;</td></tr>
<tr><th align=left>Asynchronous Update</th><td><%= Server.HtmlEncode(sAsynchronousUpdate) %>&nbsp;</td></tr>
<tr class=Shade><th align=left>Read Only</th><td><%= Server.HtmlEncode(sReadOnly) %>&nbsp;</td></tr>
<tr><th align=left>Last Restored</th><td><%= Server.HtmlEncode(sDateRestored) %>&nbsp;</td></tr>
<tr class=Shade><th align=left>Database File</th><td><%= Server.HtmlEncode(sDatabaseFile) %>&nbsp;</td></tr>
<tr><th align=left>File Size</th><td><%= Server.HtmlEncode(sDatabaseFileSize) %>&nbsp;</td></tr>
<tr class=Shade><th align=left>File Created</th><td><%= Server.HtmlEncode(sDatabaseCreationDate) %>&nbsp;</td></tr>
<tr><th align=left>File Modified</th><td><%= Server.HtmlEncode(sDatabaseModifiedDate) %>&nbsp;</td></tr>
</table>
<pre><%= Server.HtmlEncode(sDatabaseCreateSQL) %></pre>
<% GetDatabaseProps(); %>
</body>
</html>
