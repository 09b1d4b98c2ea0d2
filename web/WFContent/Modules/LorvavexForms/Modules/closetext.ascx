<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.CloseText" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Label ID="lblEndingText" runat="server" />
<telerik:RadEditor ID="edtText" runat="server" />
