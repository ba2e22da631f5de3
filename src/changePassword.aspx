<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.changePassword" %>
<html>
<head><title>DB Admin - Change Password</title><link rel="stylesheet" href="styles.css">
<script>
function Validate() {
  if (document.form1.txtNewPassword1.value != document.form1.txtNewPassword2.value) { alert("The new passwords do not match."); return false; }
  return true;
}
</script>
</head>
<body>
<form name="form1" method="post" action="changePassword.aspx" onsubmit="return Validate()">
<p class="ReportTitle">Change Password</p>
<table>
<tr><td>User Name</td><td><input type="text" name="txtUserName"></td></tr>
<tr><td>Current Password</td><td><input type="password" name="txtPassword"></td></tr>
<tr><td>New Password</td><td><input type="password" name="txtNewPassword1"></td></tr>
<tr><td>Confirm New Password</td><td><input type="password" name="txtNewPassword2"></td></tr>
<tr><td></td><td><input type="submit" name="btnChange" value="Change"></td></tr>
</table>
<p style="color:red"><%= sMsg %></p>
<p><a href="login.aspx">Login</a></p>
</form>
</body>
</html>
