<%@ Page Inherits="Microsoft.GrooveManagementServer.UI.ErrorPage" %>
<%@ Register TagPrefix="gms" TagName="Template" Src="Templates/EMSTemplateControl.ascx" %>
<html>
<body>
<form id="ErrorForm" runat="server">
<gms:Template id="Template" runat="server" />
<p><asp:Literal id="ErrorMessage" Mode="Encode" runat="server" /></p>
</form>
</body>
</html>
