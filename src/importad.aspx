<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="importad.aspx.vb" Inherits="admin_users_importad" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head runat="server">
<title>Import Users from Active Directory</title>
<asp:Literal ID="litHead" runat="server" />
</head>
<body>
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server" />
<telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
<telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server"><asp:Image ID="loadingImage1" runat="server" ImageUrl="~/images/blank.png" /></telerik:RadAjaxLoadingPanel>
<telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel2" runat="server"><asp:Image ID="loadingImage2" runat="server" ImageUrl="~/images/blank.png" /></telerik:RadAjaxLoadingPanel>
<telerik:RadAjaxPanel ID="MainPanel" runat="server">
<h1><asp:Image ID="Image2" runat="server" ImageUrl="~/images/useraccount_12x12.png" /> Import Users from Active Directory</h1>
<telerik:RadTabStrip ID="RadTabStrip1" runat="server" />
<telerik:RadMultiPage ID="RadMultiPage1" runat="server">
<telerik:RadPageView ID="DetailsPage" runat="server">
<div class="section"><asp:Label ID="Label9" runat="server" Text="Domain:" />
<telerik:RadComboBox ID="ADDomainComboBox" runat="server" AutoPostBack="true" />
LDAP Query Path: <asp:TextBox ID="ADDomainLDAP" runat="server" Width="300px" /></div>
<div class="section">Search for:
<asp:RadioButtonList ID="SearchForRadioButton" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" RepeatLayout="Flow">
<asp:ListItem Selected="True">User</asp:ListItem>
<asp:ListItem>Security Group</asp:ListItem>
</asp:RadioButtonList>
<asp:TextBox ID="SearchTextBox" runat="server" />
<asp:ImageButton ID="SearchButton" runat="server" AlternateText="Search" />
<asp:Image ID="VertSpacingImage1" runat="server" ImageUrl="~/images/blank.png" />
<asp:ImageButton ID="ViewDetailsButton" runat="server" Enabled="false" ImageUrl="~/images/grey-view-members-16.png" AlternateText="View members" /></div>
<div class="section">
<telerik:RadListBox ID="SearchResultsListBox" runat="server" />
<telerik:RadButton ID="AddButton" runat="server" Text="Add &gt;" />
<telerik:RadButton ID="RemoveButton" runat="server" Text="&lt; Remove" />
<telerik:RadListBox ID="AddNewUserListBox" runat="server" /></div>
</telerik:RadPageView>
</telerik:RadMultiPage>
<div class="section"><asp:Label ID="StatusLabel" runat="server" /></div>
<asp:LinkButton ID="SaveButton" runat="server" Text="Save" /> |
<asp:LinkButton ID="CancelButton" runat="server" Text="Cancel" />
</telerik:RadAjaxPanel>
</form>
</body>
</html>
