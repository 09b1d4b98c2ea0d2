<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.LorvavexContextAccessList" %>
<asp:UpdatePanel ID="updPanel" runat="server"><ContentTemplate>
<asp:DropDownList ID="ddlContext" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:CheckBoxList ID="chkType" runat="server"><asp:ListItem Value="U" Enabled="false" /><asp:ListItem Value="G" Enabled="false" /><asp:ListItem Value="P" Enabled="false" /></asp:CheckBoxList>
<asp:Button ID="btnSearch" runat="server" CausesValidation="false" />
<asp:ListBox ID="lstRefused" runat="server" SelectionMode="Multiple" />
<asp:Button ID="btnAddAll" runat="server" Text="&gt;&gt;" CausesValidation="false" />
<asp:Button ID="btnAdd" runat="server" Text="&gt;" CausesValidation="false" />
<asp:Button ID="btnRemove" runat="server" Text="&lt;" CausesValidation="false" />
<asp:Button ID="btnRemoveAll" runat="server" Text="&lt;&lt;" CausesValidation="false" />
<asp:ListBox ID="lstAccepted" runat="server" SelectionMode="Multiple" />
</ContentTemplate></asp:UpdatePanel>
