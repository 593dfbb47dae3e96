<%@ Application Inherits="Microsoft.GrooveManagementServer.UI.Global" %>
