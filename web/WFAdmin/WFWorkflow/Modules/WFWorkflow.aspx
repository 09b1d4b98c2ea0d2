<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.SelbeRaWorkflow" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" />
<telerik:RadMultiPage ID="configPages" runat="server" />
<telerik:RadPageView ID="Configuracoes" runat="server" />
<asp:Label ID="lblformname" runat="server" />
<asp:DropDownList ID="ddlForm" runat="server" />
<asp:HyperLink ID="lnkNewForm" runat="server" />
<asp:PlaceHolder ID="pnlDIV" runat="server" />
<asp:Label ID="lblseldiv" runat="server" />
<asp:CheckBoxList ID="cblDIV" runat="server" />
<asp:PlaceHolder ID="pnlDIVEdit" runat="server" />
<asp:Label ID="lblseldisdiv" runat="server" />
<asp:CheckBoxList ID="cblDIVEdit" runat="server" />
<asp:PlaceHolder ID="pnlDataSource" runat="server" />
<asp:Label ID="lblDescricao" runat="server" />
<asp:Repeater ID="rptContent" runat="server" />
<asp:CheckBox ID="chkmultiplo" runat="server" />
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Label ID="lblItemId" runat="server" />
<wfs:LorvavexValuePicker ID="ddlContextValue" runat="server" />
<asp:Label ID="lblCodigoAutomatico" runat="server" />
<wfs:LorvavexValuePicker ID="ddlContextCodigoAutomatico" runat="server" />
<telerik:RadPageView ID="Mensagem" runat="server" />
<asp:CheckBox ID="chkShowMsg" runat="server" />
<asp:Label ID="lblStartScreen" runat="server" />
<asp:RadioButtonList ID="rdbStartScreen" runat="server" />
<asp:Label ID="lblFirstTab" runat="server" />
<asp:RadioButtonList ID="rdbFirstTab" runat="server" />
<asp:Label ID="lblTitleTabForm" runat="server" />
<asp:TextBox ID="txtTitleTabForm" runat="server" />
<asp:CheckBox ID="chkUseDefaulTitleTabForm" runat="server" />
<asp:Label ID="lblTitleTabMsg" runat="server" />
<asp:TextBox ID="txtTitleTabMsg" runat="server" />
<asp:CheckBox ID="chkUseDefaulTitleTabMsg" runat="server" />
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
