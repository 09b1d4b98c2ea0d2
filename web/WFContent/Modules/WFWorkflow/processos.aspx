<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.processosconfig" %>
<%@ Register TagPrefix="vrcc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script></head>
<form id="form1" runat="server">
<vrcc:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:Label ID="lblAreaOnly" runat="server" />
<asp:DropDownList ID="ddlPortal" runat="server" AutoPostBack="true" />
<asp:DropDownList ID="ddlArea" runat="server" AutoPostBack="true" />
<asp:CheckBox ID="chkHidden" runat="server" />
<asp:CheckBox ID="chkdetails" runat="server" />
<asp:CheckBox ID="chkHighlightMode" runat="server" />
<asp:Label ID="lblSelProcessos" runat="server" />
<wf:SelectList ID="selProcessos" runat="server" />
<asp:Label ID="lblTemplates" runat="server" />
<asp:DropDownList ID="ddlTemplates" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</form>
</html>
