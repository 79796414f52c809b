<%@ Page Language="C#" AutoEventWireup="false" Inherits="passwords_shared_viewfolderpermissions" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Folder Permissions</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
            <script type="text/javascript">
                function displayPopupMessage(text) { alert(text); }
                function openMyRadWindow(url, width, height) { window.open(url, "_blank", "width=" + width + ",height=" + height); }
                // other windows call this to have the grid bound again
                function refreshGrid() { <%= Page.ClientScript.GetPostBackEventReference(RadAjaxManager1, "Rebind") %>; }
            </script>
        </telerik:RadCodeBlock>
        <telerik:RadAjaxPanel ID="MainPanel" runat="server">
            <h3>Folder Permissions</h3>
            <div id="PropPermissionsDiv" runat="server" visible="false" class="notice">
                <asp:Label ID="InheritanceLabel" runat="server" />
            </div>
            <div>
                Members: User Accounts, Local Security Groups<span id="AD_UI1" runat="server">, Active Directory Security Groups</span>
            </div>
            <div id="GridActions" runat="server">
                <asp:LinkButton ID="BackButton" runat="server" CssClass="stLink" Text="Back" />
                <asp:LinkButton ID="GrantPermissionsButton" runat="server" CssClass="stLink" Text="Grant Permissions" />
                <telerik:RadComboBox ID="GridActionsComboBox" runat="server" AutoPostBack="true">
                    <asp:ListItem>Grid Layout Actions...</asp:ListItem>
                    <asp:ListItem Value="10">Show 10 Rows</asp:ListItem>
                    <asp:ListItem Value="25">Show 25 Rows</asp:ListItem>
                    <asp:ListItem Value="50">Show 50 Rows</asp:ListItem>
                    <asp:ListItem Value="0">Show All Rows</asp:ListItem>
                    <asp:ListItem Value="Save">Save Grid Layout</asp:ListItem>
                </telerik:RadComboBox>
            </div>
            <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="true" PageSize="10" AllowSorting="true" AllowFilteringByColumn="true">
                <MasterTableView DataKeyNames="PasswordListACLID,Permissions,SecurityGroupID,ADSecurityGroup,UserID,UserSecurityGroup,SiteID,AccessExpiresAt,MobileAccess,PropagatePermissions">
                    <Columns>
                        <telerik:GridTemplateColumn HeaderText="Actions">
                            <ItemTemplate>
                                <telerik:RadMenu ID="RadMenu1" runat="server" CssClass="rmMenu" OnItemClick="RadMenu1_ItemClick">
                                    <telerik:RadMenuItem runat="server" Text="Change Access to 'View'" />
                                    <telerik:RadMenuItem runat="server" Text="Change Access to 'Modify'" />
                                    <telerik:RadMenuItem runat="server" Text="Change Access to 'Admin'" />
                                    <telerik:RadMenuItem runat="server" Text="View Local Security Group Membership" Visible="false" />
                                    <telerik:RadMenuItem runat="server" Text="View Active Directory Security Group Membership" Visible="false" />
                                    <telerik:RadMenuItem runat="server" Text="Remove Access" />
                                </telerik:RadMenu>
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridBoundColumn DataField="UserSecurityGroup" HeaderText="User Account / Security Group" />
                        <telerik:GridBoundColumn DataField="Permission" HeaderText="Permissions" />
                        <telerik:GridTemplateColumn UniqueName="AccessExpiresAt" HeaderText="Expires">
                            <ItemTemplate>
                                <asp:Image ID="ExpiresAtImage" runat="server" ImageUrl="~/images/expires.png" Visible='<%# Eval("AccessExpiresAt") is DateTime %>' />
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                    </Columns>
                    <NestedViewTemplate>
                        <asp:Label ID="Label1" runat="server" Text='<%# Eval("Description") %>' />
                    </NestedViewTemplate>
                </MasterTableView>
            </telerik:RadGrid>
        </telerik:RadAjaxPanel>
    </form>
</body>
</html>
