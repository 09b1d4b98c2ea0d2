<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.CollectionItems" MasterPageFile="EditorModal.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:PlaceHolder ID="phCollection" runat="server">
<asp:Label ID="lblItens" runat="server" />
<telerik:RadListBox ID="lstItems" runat="server" />
<asp:LinkButton ID="lnkEditItem" runat="server" />
</asp:PlaceHolder>
<asp:Button ID="btnNewItem" runat="server" />
<asp:PlaceHolder ID="phItemEdit" runat="server" Visible="false">
<asp:Label ID="lblTituloItem" runat="server" />
<asp:TextBox ID="txtTituloItem" runat="server" />
<asp:Label ID="lblValorItem" runat="server" />
<asp:TextBox ID="txtValorItem" runat="server" />
<asp:PlaceHolder ID="phdependencies" runat="server">
<asp:Label ID="lblDependencies" runat="server" />
<asp:DropDownList ID="ddlDependency" runat="server" />
<asp:DropDownList ID="ddlDepFields" runat="server" />
</asp:PlaceHolder>
<asp:Label ID="lblError" runat="server" />
<asp:Button ID="btnOKItem" runat="server" />
<asp:Button ID="btnCancelItem" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phActions" runat="server">
<asp:Button ID="btnOK" runat="server" />
<asp:Button ID="btnCancela" runat="server" />
</asp:PlaceHolder>
</asp:Content>
