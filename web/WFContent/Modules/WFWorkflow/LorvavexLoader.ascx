<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.LorvavexLoader" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<wf:WindowManager ID="LorvavexWindowManager" runat="server" />
<telerik:RadWindow ID="LorvavexWindow" runat="server" />
<asp:PlaceHolder ID="phScripts" runat="server" />
