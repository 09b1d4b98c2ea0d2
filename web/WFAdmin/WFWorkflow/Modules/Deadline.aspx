<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Deadline" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lbletapa" runat="server" />
<wfs:MyList ID="lstetapa" runat="server" />
<asp:Label ID="lblprazo" runat="server" />
<wf:CascadingDDL ID="lstprazo" runat="server" />
<asp:Label ID="lblPreset" runat="server" />
<wfs:LorvavexContextList ID="ddlContextValue" runat="server" />
<asp:CheckBox ID="chkrequired" runat="server" />
<asp:Button ID="btnadd" runat="server" />
<asp:UpdatePanel ID="pnlitems" runat="server"><ContentTemplate>
<asp:DataList ID="lstdeadlines" runat="server"><ItemTemplate><asp:Label ID="lblitem" runat="server" /> <asp:ImageButton ID="btndelete" runat="server" AlternateText="X" CausesValidation="false" /></ItemTemplate></asp:DataList>
</ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
