<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.logout" %>
