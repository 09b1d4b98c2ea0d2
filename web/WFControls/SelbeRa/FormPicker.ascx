<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormPicker" %>
<%@ Register TagPrefix="vru" Namespace="DrataVia.ValdaRex.UI" Assembly="DrataVia.ValdaRex.UI" %>
<script type="text/javascript" src="<%= ResolveUrl("~/WFResources/Themes/js/selbera-editor.js") %>"></script>
<script type="text/javascript">
window.formPickerServiceUrl = '<%= ResolveUrl("~/WFControls/SelbeRa/FormPickerService.asmx") %>';
function GetAreaList<%= ID %>() { formPickerAreas(document.getElementById('<%= lstportal.ClientID %>'), document.getElementById('<%= lstarea.ClientID %>'), document.getElementById('<%= lstform.ClientID %>')); }
function GetFormsList<%= ID %>() { formPickerForms(document.getElementById('<%= lstarea.ClientID %>'), document.getElementById('<%= lstform.ClientID %>')); }
</script>
<p><asp:Label ID="lblportal" runat="server" /> <vru:MyList ID="lstportal" runat="server" /></p>
<p><asp:Label ID="lblarea" runat="server" /> <vru:MyList ID="lstarea" runat="server" /></p>
<p><asp:Label ID="lblform" runat="server" /> <vru:MyList ID="lstform" runat="server" AutoPostBack="true" /></p>
