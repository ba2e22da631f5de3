<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.login" %>
<html>
<head><title>DB Admin - Login</title>
<link rel="stylesheet" href="styles.css">
<script>if (top != self) top.location = self.location.href;</script>
</head>
<body onload="document.form1.txtUserName.focus()">
<form name="form1" method="post" action="login.aspx">
<p class="ReportTitle">DB Admin</p>
<table>
<tr><td>User Name</td><td><input type="text" name="txtUserName"></td></tr>
<tr><td>Password</td><td><input type="password" name="txtPassword"></td></tr>
<tr><td></td><td><input type="submit" name="btnLogin" value="Login"></td></tr>
</table>
<p style="color:red"><%= sMsg %></p>
<p><a href="forgotPassword.aspx">Forgot password</a> | <a href="changePassword.aspx">Change password</a></p>
</form>
</body>
</html>
