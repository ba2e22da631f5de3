<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.ConnectionTest" %>
