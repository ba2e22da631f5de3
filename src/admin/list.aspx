<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.list" %>
<html>
<head><title>DB Admin - Administration</title>
<link rel="stylesheet" href="../styles.css">
<base target="main">
<script>
var oSelectedNode = null;

function ToggleDisplay(n) {
  var oDiv = document.getElementById("div" + n);
  var bShow = oDiv.style.display == "none";
  oDiv.style.display = bShow ? "" : "none";
  document.getElementById("btn" + n).src = bShow ? "../images/minus.gif" : "../images/plus.gif";
}

function SelectNode(a) {
  if (oSelectedNode) oSelectedNode.style.color = "";
  oSelectedNode = a;
  a.style.color = "red";
}

</script>
</head>
<body onload="oSelectedNode = document.getElementById('l<%= iSelectedItem %>')">
<%= sTreeText %>
</body>
</html>
