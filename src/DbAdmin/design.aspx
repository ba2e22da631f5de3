<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.DbAdmin_design" %>
<html>
<head><title>DB Admin</title></head>
<frameset cols="260,*">
  <frameset rows="<%= true.Equals(Session["IsAdmin"]) ? "*,160" : "*,0" %>">
    <frame name="tree" src="analyzertree.aspx">
    <frame name="menu" src="<%= true.Equals(Session["IsAdmin"]) ? "../admin/list.aspx" : "about:blank" %>">
  </frameset>
  <frame name="main" src="about:blank">
</frameset>
</html>
