<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.AccessControls.BaseAccessList" %>
<%@ Register Assembly="DrataVia.ServerControls" Namespace="DrataVia.ServerControls" TagPrefix="wf" %>
<div id="pnlBox" runat="server">
<asp:UpdatePanel ID="pnlSearch" runat="server">
    <ContentTemplate>
        <asp:RadioButtonList ID="itemType" runat="server" AutoPostBack="true" />
        <wf:UserPicker ID="selectUser" runat="server" AutoPostBack="true" />
        <wf:RolePicker ID="selectRole" runat="server" AutoPostBack="true" />
        <wf:RoleGroupPicker ID="selectRoleGroup" runat="server" AutoPostBack="true" />
        <div id="itemsContainer" runat="server">
            <asp:Repeater ID="rptAccessList" runat="server">
                <ItemTemplate>
                    <asp:Label ID="itemName" runat="server" />
                    <asp:HiddenField ID="aclId" runat="server" />
                    <asp:LinkButton ID="lnkDelete" runat="server" />
                </ItemTemplate>
            </asp:Repeater>
        </div>
        <asp:Label ID="lblEmpty" runat="server" />
        <asp:LinkButton ID="lnkClear" runat="server" />
    </ContentTemplate>
</asp:UpdatePanel>
</div>
