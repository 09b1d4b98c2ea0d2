<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.PDFCreator" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Label ID="lblArquivo" runat="server" />
<asp:FileUpload ID="pdfFile" runat="server" />
<asp:RegularExpressionValidator ID="vlarquivo" runat="server" ControlToValidate="pdfFile" ValidationExpression=".*\.[Pp][Dd][Ff]" />
<asp:Button ID="btnLoad" runat="server" />
<asp:Label ID="lblFileName" runat="server" />
<asp:PlaceHolder ID="phFields" runat="server" Visible="false">
<asp:Label ID="lblFields" runat="server" />
<asp:DropDownList ID="ddlPDFFields" runat="server" />
<asp:Label ID="lblEditFieldName" runat="server" Visible="false" />
<wfs:LorvavexContextList ID="PDFFieldValue" runat="server" />
<asp:Button ID="btnAdd" runat="server" />
<asp:Button ID="btnCancelEdit" runat="server" Visible="false" CausesValidation="false" />
<asp:Repeater ID="rptFields" runat="server">
<ItemTemplate><div><asp:Label ID="lblFieldName" runat="server" /> <asp:Image ID="imgIcon" runat="server" /><asp:Label ID="lblFieldValue" runat="server" /> <asp:ImageButton ID="editField" runat="server" AlternateText="Edit" CausesValidation="false" /> <asp:ImageButton ID="removeField" runat="server" AlternateText="Remove" CausesValidation="false" /></div></ItemTemplate>
</asp:Repeater>
</asp:PlaceHolder>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
