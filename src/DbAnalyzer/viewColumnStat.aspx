<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewColumn" %>
<html>
<head><title>Column Values</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle"><a href="../DbAdmin/viewTable.aspx?connectionId=<%= Server.UrlEncode(sConnectionId) %>&db=<%= Server.UrlEncode(sDatabaseName) %>&table=<%= Server.UrlEncode(sTableName) %>"><%= Server.HtmlEncode(sTableName) %></a>
. <%= Server.HtmlEncode(Request.QueryString["column"] + "") %></p>
<% GetColumnTable(); %>
</body>
</html>
