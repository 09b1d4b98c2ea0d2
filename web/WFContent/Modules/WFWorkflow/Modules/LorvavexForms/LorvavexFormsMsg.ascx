<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormsMsg1" %>
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phSelDIVs" runat="server">
<asp:Label ID="lblShowdivs" runat="server" />
<asp:CheckBoxList ID="chkShowDIVs" runat="server" />
</asp:PlaceHolder>
