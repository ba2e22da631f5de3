<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.forgotPassword" %>
<html>
<head><title>DB Admin - Forgot Password</title><link rel="stylesheet" href="styles.css"></head>
<body>
<form name="form1" method="post" action="forgotPassword.aspx">
<p class="ReportTitle">Forgot Password</p>
<p>Email <input type="text" name="txtEmail"> <input type="submit" name="btnSend" value="Send"></p>
<p style="color:red"><%= Server.HtmlEncode(sMsg) %></p>
<p><a href="login.aspx">Login</a></p>
</form>
</body>
</html>
