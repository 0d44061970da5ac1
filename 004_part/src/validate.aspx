<%@ Page AutoEventWireup="false" Inherits="validate" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"><title id="lblTitle" runat="server"></title>
<style id="MainStyleSheet" runat="server"></style>
<style id="NonMobileStyles" runat="server"></style>
</head>
<body>
<form id="form1" runat="server">
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server" />
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<telerik:RadFormDecorator ID="RadFormDecorator1" runat="server" />
<telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server">
<telerik:RadSplitter ID="SplitterMain" runat="server">
<telerik:RadPane ID="PaneTop" runat="server"><asp:Label ID="lblHeader" runat="server" /></telerik:RadPane>
<telerik:RadPane ID="PaneMiddle" runat="server">
<div id="ConfirmationDiv" runat="server"></div>
<div id="SurveyBox" runat="server"><asp:Table ID="TableSurvey" runat="server" /></div>
<div id="rowCustom" runat="server"></div>
<telerik:RadButton ID="btnSubmit" runat="server" />
<telerik:RadButton ID="btnReject" runat="server" />
<asp:Label ID="lblError" runat="server" />
</telerik:RadPane>
<telerik:RadPane ID="PaneBottom" runat="server">
<asp:Label ID="lblCopyright" runat="server" />
<asp:HyperLink ID="Email2DBLink" runat="server" />
</telerik:RadPane>
</telerik:RadSplitter>
</telerik:RadAjaxPanel>
</form>
</body>
</html>
