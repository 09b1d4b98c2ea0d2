<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Arquivo1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Label ID="lbltexto" runat="server" />
<telerik:RadAsyncUpload ID="fuarquivo" runat="server" />
<asp:Button ID="btnok" runat="server" />
