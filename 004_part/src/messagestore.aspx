<%@ Page AutoEventWireup="false" Inherits="messagestore" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head id="Head1" runat="server"><title>Message Store</title></head>
<body>
<form id="form1" runat="server">
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server" />
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<telerik:RadSkinManager ID="RadSkinManager1" runat="server" />
<telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server">
<telerik:RadSplitter ID="SplitterMain" runat="server">
<telerik:RadPane ID="PaneTop" runat="server">
<telerik:RadMenu ID="Menu" runat="server">
<Items>
<telerik:RadMenuItem Text="Mark As Read" Value="miMarkAsRead" />
<telerik:RadMenuItem Text="Reprocess" Value="miReprocess" />
<telerik:RadMenuItem Text="Remove" Value="miRemove" />
<telerik:RadMenuItem Text="Matched" Value="miMatched" />
<telerik:RadMenuItem Text="Failed" Value="miFailed" />
<telerik:RadMenuItem Text="Show Preview Pane" Value="miPreview" />
<telerik:RadMenuItem Text="Metro" Value="miThemeMetro" />
<telerik:RadMenuItem Text="Default" Value="miThemeDefault" />
<telerik:RadMenuItem Text="Blue" Value="miThemeBlue" />
<telerik:RadMenuItem Text="Black" Value="miThemeBlack" />
<telerik:RadMenuItem Text="Green" Value="miThemeGreen" />
<telerik:RadMenuItem Text="Sunset" Value="miThemeSunset" />
<telerik:RadMenuItem Text="Logout" Value="miLogout" />
</Items>
</telerik:RadMenu>
<telerik:RadTextBox ID="txtSearch" runat="server" AutoPostBack="true" />
</telerik:RadPane>
<telerik:RadPane ID="PaneMiddle" runat="server">
<telerik:RadSplitter ID="Splitter" runat="server">
<telerik:RadPane ID="PaneTree" runat="server">
<telerik:RadTabStrip ID="AccountFolderTabs" runat="server" />
<telerik:RadMultiPage ID="MultiPage1" runat="server">
<telerik:RadPageView ID="PageFolders" runat="server"><telerik:RadTreeView ID="Tree" runat="server" /></telerik:RadPageView>
<telerik:RadPageView ID="PageAccounts" runat="server"><telerik:RadPanelBar ID="PanelAccounts" runat="server" /></telerik:RadPageView>
</telerik:RadMultiPage>
</telerik:RadPane>
<telerik:RadSplitBar ID="RadSplitBar1" runat="server" />
<telerik:RadPane ID="PaneList" runat="server">
<telerik:RadWindowManager ID="RadWindowManager" runat="server" />
<telerik:RadGrid ID="MessageGrid" runat="server" DataKeyNames="RecordNo,MessageFlags,AccountID,FolderID" />
</telerik:RadPane>
<telerik:RadSplitBar ID="RadSplitBar2" runat="server" />
<telerik:RadPane ID="PanePreview" runat="server" />
</telerik:RadSplitter>
</telerik:RadPane>
<telerik:RadPane ID="PaneBottom" runat="server" />
</telerik:RadSplitter>
</telerik:RadAjaxPanel>
<telerik:RadCodeBlock ID="RadCodeBlock2" runat="server" />
<asp:HiddenField ID="lblViewUrl" runat="server" />
</form>
</body>
</html>
