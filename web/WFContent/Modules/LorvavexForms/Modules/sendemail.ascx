<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.SendEmail" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:HiddenField ID="hidAlias" runat="server" />
<asp:HiddenField ID="hidDIVs" runat="server" />
<asp:Label ID="lblMailDest" runat="server" />
<asp:TextBox ID="txtMailDest" runat="server" />
<asp:Label ID="lblMailTitle" runat="server" />
<asp:TextBox ID="txtMailTitle" runat="server" />
<asp:Label ID="lblMailText" runat="server" />
<telerik:RadEditor ID="mailText" runat="server" />
