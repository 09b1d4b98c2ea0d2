<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.FiltroDinamico" %>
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
<asp:Label ID="lblType" runat="server" />
<asp:RadioButton ID="rblExec" runat="server" GroupName="filteruse" AutoPostBack="true" />
<asp:RadioButton ID="rblMgmnt" runat="server" GroupName="filteruse" AutoPostBack="true" />
<asp:Label ID="lblfiltertype" runat="server" />
<asp:RadioButton ID="selrestricao" runat="server" GroupName="filtertype" />
<asp:RadioButton ID="selreplace" runat="server" GroupName="filtertype" />
<asp:Label ID="lbllegend" runat="server" />
<asp:Label ID="lblformat" runat="server" />
<asp:RadioButtonList ID="rbformat" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phFixed" runat="server">
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phDynamic" runat="server">
<asp:Label ID="lblfiltro" runat="server" />
<asp:RadioButtonList ID="rbfiltertype" runat="server" />
<wfs:LorvavexContextList ID="ddlFiltro" runat="server" />
</asp:PlaceHolder>
<asp:Button ID="btnSaveFilter" runat="server" CausesValidation="false" />
<asp:Label ID="lblFilter" runat="server" />
<asp:Label ID="lblNoFilter" runat="server" />
<asp:Repeater ID="rptFilters" runat="server">
<ItemTemplate><div><span id="text" runat="server"><asp:Label ID="lbltext" runat="server" /></span> <asp:LinkButton ID="btnDeleteRule" runat="server" Text="X" CausesValidation="false" /></div></ItemTemplate>
</asp:Repeater>
</ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
