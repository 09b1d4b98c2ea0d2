<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.FiltraUsuario1" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lbletapa" runat="server" />
<asp:DropDownList ID="lstetapa" runat="server" />
<asp:UpdatePanel ID="pnlfilter" runat="server"><ContentTemplate>
<asp:Label ID="lbllegend" runat="server" />
<asp:Label ID="lblformat" runat="server" />
<asp:RadioButtonList ID="rbformat" runat="server" />
<asp:PlaceHolder ID="phFixed" runat="server">
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phDynamic" runat="server">
<asp:Label ID="lblfiltro" runat="server" />
<wfs:LorvavexContextList ID="ddlFiltro" runat="server" />
</asp:PlaceHolder>
<asp:Button ID="btnSaveFilter" runat="server" CausesValidation="false" />
<asp:Repeater ID="rptFilters" runat="server">
<ItemTemplate><div><asp:Label ID="lbltext" runat="server" /> <asp:LinkButton ID="btnDeleteRule" runat="server" Text="X" CausesValidation="false" /></div></ItemTemplate>
</asp:Repeater>
</ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
