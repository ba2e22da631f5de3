<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewStatData" %>
<html>
<head><title>Statistics Data</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle"><a href="viewStatistics.aspx?<%= "connectionId=" + Server.UrlEncode(sConnectionId) + "&db=" + Server.UrlEncode(sDatabaseName) + "&table=" + Server.UrlEncode(sTableName) %>"><%= Server.HtmlEncode(sTableName) %></a> . <%= Server.HtmlEncode(Request.QueryString["name"] + "") %></p>
<% GetTable(); %>
</body>
</html>
