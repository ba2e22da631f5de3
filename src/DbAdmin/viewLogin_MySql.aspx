<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.viewLogin_MySql" %>
<html>
<head><title>Login</title>
<link rel="stylesheet" href="../styles.css">
</head>
<body>
<p class="ReportTitle">Login <%= Server.HtmlEncode(sUser) %></p>
<form name="form1" method="post">
<p>Global privileges</p>
<% GetTable_MySql(); %>
<% if (!bDbAccess) { %>
<p>mysql.user cannot be read: the privileges shown come from INFORMATION_SCHEMA.SCHEMA_PRIVILEGES.</p>
<% } %>
<input type="submit" name="btnUpdate" value="Update">
</form>
</body>
</html>
