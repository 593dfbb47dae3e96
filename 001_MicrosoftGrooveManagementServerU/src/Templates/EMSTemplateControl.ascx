<%@ Control Inherits="Microsoft.GrooveManagementServer.UI.Templates.EMSTemplateControl" %>
