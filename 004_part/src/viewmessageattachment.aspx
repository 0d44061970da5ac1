<%@ Page AutoEventWireup="false" Inherits="viewmessageattachment" %>
<html>
<head id="Head1" runat="server"><title>Attachment</title></head>
<body>
<form id="form1" runat="server">
<asp:HyperLink ID="linkAttachment" runat="server" />
<asp:Label ID="lblError" runat="server" />
</form>
</body>
</html>
