<%@ Page AutoEventWireup="false" Inherits="callback" %>
<html>
<body>
<form id="form1" runat="server">
<asp:Label ID="lblData" runat="server" />
</form>
</body>
</html>
