<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.CancelaEtapa" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:RadioButtonList ID="rblSelSteps" runat="server" />
<asp:PlaceHolder ID="phSteps" runat="server">
<asp:Label ID="lblEtapa" runat="server" />
<asp:DropDownList ID="ddlEtapa" runat="server" />
<asp:ImageButton ID="btnAddStep" runat="server" AlternateText="Add" CausesValidation="false" />
<asp:Repeater ID="rptSteps" runat="server">
<HeaderTemplate><asp:Label ID="lblStepTitle" runat="server" /></HeaderTemplate>
<ItemTemplate><div><asp:Label ID="lblStepName" runat="server" /> <asp:ImageButton ID="btndelStep" runat="server" CausesValidation="false" /></div></ItemTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
