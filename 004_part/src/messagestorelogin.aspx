<%@ Page AutoEventWireup="false" Inherits="messagestorelogin" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head><title>Message Store</title></head>
<body>
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<asp:Image ID="imgLogo" runat="server" />
<telerik:RadTextBox ID="txtUser" runat="server" />
<telerik:RadTextBox ID="txtPassword" runat="server" TextMode="Password" />
<telerik:RadButton ID="btnLogin" runat="server" Text="Login" />
<asp:Label ID="lblError" runat="server" />
<asp:Image ID="imgQUAROVIO" runat="server" />
<asp:HyperLink ID="linkQUAROVIO" runat="server" />
</form>
</body>
</html>
