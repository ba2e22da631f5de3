<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="DbAdmin.Excel1" %>
<html>
<head><title>Save as Excel</title></head>
<body></body>
</html>
