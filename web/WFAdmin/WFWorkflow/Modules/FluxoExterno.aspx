<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.FluxoExterno" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:Label ID="lblprocesso" runat="server" />
<wfs:MyList ID="lstprocesso" runat="server" AutoPostBack="true" />
<asp:Label ID="lblentrada" runat="server" />
<wfs:MyList ID="lstentradas" runat="server" />
<asp:CheckBox ID="chksincrono" runat="server" />
<asp:Label ID="lblTipoItem" runat="server" />
<wfs:MyList ID="lstTipoItem" runat="server" AutoPostBack="true" />
<asp:Label ID="lblTipoExec" runat="server" />
<wfs:MyList ID="lstTipoExec" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phselitem" runat="server">
<asp:Label ID="lblSelItem" runat="server" />
<wfs:LorvavexContextList ID="ddlSelItem" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phparams" runat="server">
<asp:Label ID="lblParam1" runat="server" />
<wfs:LorvavexContextList ID="ddlParam1" runat="server" />
<asp:Label ID="lblParam2" runat="server" />
<wfs:LorvavexContextList ID="ddlParam2" runat="server" />
<asp:Label ID="lblParam3" runat="server" />
<wfs:LorvavexContextList ID="ddlParam3" runat="server" />
<asp:Label ID="lblParam4" runat="server" />
<wfs:LorvavexContextList ID="ddlParam4" runat="server" />
<asp:Label ID="lblParam5" runat="server" />
<wfs:LorvavexContextList ID="ddlParam5" runat="server" />
<asp:Label ID="lblParam6" runat="server" />
<wfs:LorvavexContextList ID="ddlParam6" runat="server" />
<asp:Label ID="lblParam7" runat="server" />
<wfs:LorvavexContextList ID="ddlParam7" runat="server" />
<asp:Label ID="lblParam8" runat="server" />
<wfs:LorvavexContextList ID="ddlParam8" runat="server" />
<asp:Label ID="lblParam9" runat="server" />
<wfs:LorvavexContextList ID="ddlParam9" runat="server" />
<asp:Label ID="lblParam10" runat="server" />
<wfs:LorvavexContextList ID="ddlParam10" runat="server" />
</asp:PlaceHolder>
<asp:Label ID="lblpropagaanexos" runat="server" />
<wfs:MyList ID="lstpropagaanexos" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkshowparent" runat="server" />
<asp:PlaceHolder ID="phanexos" runat="server">
<asp:Label ID="lblanexos" runat="server" />
<asp:CheckBoxList ID="chkanexos" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phLoop" runat="server">
<asp:Label ID="lblAttachment" runat="server" />
<asp:DropDownList ID="ddlAttachment" runat="server" />
<asp:Label ID="lblmaxItems" runat="server" />
<asp:TextBox ID="txtMaxItems" runat="server" />
</asp:PlaceHolder>
</ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
