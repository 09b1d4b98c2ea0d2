<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.LorvavexContextAccessList" %>
<asp:UpdatePanel ID="updPanel" runat="server" />
<asp:DropDownList ID="ddlContext" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:CheckBoxList ID="chkType" runat="server" />
<asp:Button ID="btnSearch" runat="server" />
<asp:ListBox ID="lstRefused" runat="server" />
<asp:Button ID="btnAddAll" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnRemove" runat="server" />
<asp:Button ID="btnRemoveAll" runat="server" />
<asp:ListBox ID="lstAccepted" runat="server" />
