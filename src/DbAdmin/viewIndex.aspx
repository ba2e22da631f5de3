<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewIndex" %>
<html>
<head><title>Index</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle"><a href="viewTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>"><%= Server.HtmlEncode(sTableName) %></a>
. <%= Server.HtmlEncode(Request.QueryString["index"] + "") %></p>
<% GetTable(); %>
</body>
</html>
