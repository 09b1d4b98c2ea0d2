<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Email" %>
<%@ Register Src="~/WFContent/Modules/WFWorkflow/EmailEdit.ascx" TagPrefix="uc" TagName="EmailEdit" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:CheckBox ID="chkconteudo" runat="server" />
<asp:CheckBox ID="chkdestinatarios" runat="server" />
<uc:EmailEdit ID="EmailInfo" runat="server" />
<asp:Panel ID="pnlAttachment" runat="server">
<asp:Label ID="lbladdattachment" runat="server" />
<asp:CheckBoxList ID="chkattachment" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlTemplates" runat="server">
<asp:Label ID="lblUseTemplate" runat="server" />
<asp:DropDownList ID="ddlTemplates" runat="server" />
</asp:Panel>
<asp:Label ID="lblsender" runat="server" />
<asp:TextBox ID="txtsender" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
