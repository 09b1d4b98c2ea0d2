<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.SubProcess1" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:DropDownList ID="lstSubProcess" runat="server" AutoPostBack="true" />
<asp:Label ID="lblTitle" runat="server" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:Label ID="lblFields" runat="server" />
<asp:Label ID="lblparam" runat="server" />
<asp:Label ID="lblrun" runat="server" />
<asp:Repeater ID="repParams" runat="server"><ItemTemplate><div><asp:Label ID="lblparname" runat="server" /> <wfs:LorvavexContextList ID="ddlParValue" runat="server" /></div></ItemTemplate></asp:Repeater>
<asp:Label ID="lblLoop" runat="server" />
<asp:Label ID="lblAttachment" runat="server" />
<asp:DropDownList ID="ddlAttachment" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddlAttPath" runat="server" />
<asp:PlaceHolder ID="phLoopDefs" runat="server">
<asp:CheckBox ID="chkParallel" runat="server" />
<asp:CheckBox ID="chkAddItemsToLoop" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phExecDefs" runat="server">
<asp:CheckBox ID="chkAddIteration" runat="server" />
</asp:PlaceHolder>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form>
</html>
