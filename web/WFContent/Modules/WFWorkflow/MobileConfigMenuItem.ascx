<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.MobileConfigMenuItem" %>
<div class="mobile-menu-item">
<asp:TextBox ID="txtName" runat="server" />
<asp:DropDownList ID="ddlType" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlType_SelectedIndexChanged" />
<asp:DropDownList ID="ddlValue" runat="server" />
<asp:TextBox ID="txtValue" runat="server" />
<asp:RequiredFieldValidator ID="reqUrl" runat="server" ControlToValidate="txtValue" Display="Dynamic" Text="*" Enabled="false" />
<asp:Label ID="lblDesc" runat="server" />
<asp:Button ID="bntRemove" runat="server" Text="X" CausesValidation="false" OnClick="bntRemove_Click" />
</div>
