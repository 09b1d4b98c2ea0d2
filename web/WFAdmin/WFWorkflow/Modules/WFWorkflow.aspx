<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.SelbeRaWorkflow" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:Label ID="lblModuleName" runat="server" />
<telerik:RadTabStrip ID="tbConfig" runat="server" MultiPageID="configPages" SelectedIndex="0"><Tabs><telerik:RadTab runat="server" /><telerik:RadTab runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="configPages" runat="server" SelectedIndex="0">
<telerik:RadPageView ID="Configuracoes" runat="server">
<p><asp:Label ID="lblformname" runat="server" /> <asp:DropDownList ID="ddlForm" runat="server" AutoPostBack="true" /> <asp:HyperLink ID="lnkNewForm" runat="server" Text="+" Target="_blank" /></p>
<asp:PlaceHolder ID="pnlDIV" runat="server" Visible="false"><p><asp:Label ID="lblseldiv" runat="server" /></p><asp:CheckBoxList ID="cblDIV" runat="server" /></asp:PlaceHolder>
<asp:PlaceHolder ID="pnlDIVEdit" runat="server" Visible="false"><p><asp:Label ID="lblseldisdiv" runat="server" /></p><asp:CheckBoxList ID="cblDIVEdit" runat="server" /></asp:PlaceHolder>
<asp:PlaceHolder ID="pnlDataSource" runat="server" Visible="false">
<p><asp:Label ID="lblDescricao" runat="server" /></p>
<asp:Repeater ID="rptContent" runat="server">
<HeaderTemplate><table><tr><th><asp:Label ID="lblXmlTitle" runat="server" /></th><th><asp:Label ID="lblatividades" runat="server" /></th></tr></HeaderTemplate>
<ItemTemplate><tr><td><asp:Label ID="lblXml" runat="server" /></td><td><asp:DropDownList ID="cboAtividade" runat="server" /></td></tr></ItemTemplate>
<FooterTemplate></table></FooterTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<p><asp:CheckBox ID="chkmultiplo" runat="server" /></p>
<p><asp:Label ID="lblacesso" runat="server" /></p>
<wf:AccessList ID="listaacesso" runat="server" />
<p><asp:Label ID="lblItemId" runat="server" /> <wfs:LorvavexValuePicker ID="ddlContextValue" runat="server" /></p>
<p><asp:Label ID="lblCodigoAutomatico" runat="server" /> <wfs:LorvavexValuePicker ID="ddlContextCodigoAutomatico" runat="server" /></p>
</telerik:RadPageView>
<telerik:RadPageView ID="Mensagem" runat="server">
<p><asp:CheckBox ID="chkShowMsg" runat="server" /></p>
<p><asp:Label ID="lblStartScreen" runat="server" /> <asp:RadioButtonList ID="rdbStartScreen" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="0" Selected="true" /><asp:ListItem Value="1" /></asp:RadioButtonList></p>
<p><asp:Label ID="lblFirstTab" runat="server" /> <asp:RadioButtonList ID="rdbFirstTab" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="0" Selected="true" /><asp:ListItem Value="1" /></asp:RadioButtonList></p>
<p><asp:Label ID="lblTitleTabForm" runat="server" /> <asp:TextBox ID="txtTitleTabForm" runat="server" /> <asp:CheckBox ID="chkUseDefaulTitleTabForm" runat="server" /></p>
<p><asp:Label ID="lblTitleTabMsg" runat="server" /> <asp:TextBox ID="txtTitleTabMsg" runat="server" /> <asp:CheckBox ID="chkUseDefaulTitleTabMsg" runat="server" /></p>
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
</telerik:RadPageView>
</telerik:RadMultiPage>
<asp:Button ID="btnOK" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
