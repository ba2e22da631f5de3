<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin._default" %>
