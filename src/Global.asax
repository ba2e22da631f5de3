<%@ Application Inherits="DbAdmin.Global" %>
