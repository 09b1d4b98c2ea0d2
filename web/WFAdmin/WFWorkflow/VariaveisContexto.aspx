<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.VariaveisContexto" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lblTitle" runat="server" />
<asp:PlaceHolder ID="phSelProcess" runat="server" />
<asp:Label ID="lblProcess" runat="server" />
<asp:DropDownList ID="ddlProcess" runat="server" />
<asp:Label ID="lblCategory" runat="server" />
<wfs:LorvavexContextCategories ID="ContextCategories" runat="server" />
<asp:Label ID="lblVariables" runat="server" />
<wfs:LorvavexContextList ID="ContextValues" runat="server" />
<textarea id="selValue" runat="server"></textarea>
<input type="button" id="btnCopy" runat="server" />
<input type="button" id="btnCancel" runat="server" />
</form>
</html>
