<%@ Page %>
<%@ Register TagPrefix="mv" Namespace="VASPMVv501net" Assembly="VASPMVv501net" %>
<html>
<body>
<form id="Form1" runat="server">
<mv:ASPMonthView id="Calendar" runat="server" />
<mv:ASPMonthView id="PostBackCalendar" ComponentID="MV2" StartDate="2024-02-01" AutoPostBack="true" runat="server" />
</form>
</body>
</html>
