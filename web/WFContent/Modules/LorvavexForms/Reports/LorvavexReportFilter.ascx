<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexReportFilter" %>
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txtValue" runat="server" />
<asp:Label ID="lblTo" runat="server" />
<asp:TextBox ID="txtvalue2" runat="server" />
<asp:DropDownList ID="ddlItems" runat="server" />
