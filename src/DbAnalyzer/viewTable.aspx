<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewTable" %>
<html>
<head><title>Column Profile</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle">Column Profile <%= Server.HtmlEncode(sTableName) %></p>
<% GetTable(); %>
<br>
<% GetColumnsTable(); %>
</body>
</html>
