<%@ Page AutoEventWireup="false" Inherits="viewmessage" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head id="Head1" runat="server"><title>Message</title><link id="cssLink" runat="server" rel="stylesheet" type="text/css" /></head>
<body>
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadTabStrip ID="RadTabStrip1" runat="server" />
<telerik:RadMultiPage ID="RadMultiPage1" runat="server">
<telerik:RadPageView ID="PageMessage" runat="server">
<div id="topPane" runat="server">
<div id="subjectpane" runat="server">
<asp:Image ID="imgImportance" runat="server" Visible="false" ImageUrl="Images/Importance.gif" /><asp:Image ID="imgLowImportance" runat="server" Visible="false" ImageUrl="Images/LowImportance.gif" /><asp:Image ID="imgPrivate" runat="server" Visible="false" ImageUrl="Images/Private.gif" />
<asp:Label ID="lblSubject" runat="server" />
</div>
<div id="rwFrom" runat="server">From: <asp:HyperLink ID="lnkFrom" runat="server" /></div>
<div id="rwDate" runat="server">Date: <asp:Label ID="lblMessageDate" runat="server" /></div>
<div id="rwProcessedDate" runat="server">Processed: <asp:Label ID="lblProcessedDate" runat="server" /></div>
<div id="rwProcessedBy" runat="server">Processed by: <asp:Label ID="lblProcessedBy" runat="server" /></div>
<div id="rwTo" runat="server">To: <span id="cellTo" runat="server"></span></div>
<div id="rwCC" runat="server">CC: <span id="cellCC" runat="server"></span></div>
<div id="rwBCC" runat="server">BCC: <span id="cellBCC" runat="server"></span></div>
<div id="rwAtt" runat="server"><asp:Table ID="TableAttachments" runat="server" /></div>
<div id="rwErr" runat="server"><asp:Label ID="lblError" runat="server" /></div>
</div>
<iframe id="ContentFrame" runat="server"></iframe>
</telerik:RadPageView>
<telerik:RadPageView ID="PageLog" runat="server"><asp:Table ID="TableLog" runat="server" /></telerik:RadPageView>
<telerik:RadPageView ID="PageHeaders" runat="server"><asp:Table ID="TableHeaders" runat="server" /></telerik:RadPageView>
</telerik:RadMultiPage>
<asp:Label ID="lblStatus" runat="server" />
<asp:HyperLink ID="linkPoweredBy" runat="server" />
</form>
</body>
</html>
