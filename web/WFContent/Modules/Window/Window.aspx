<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.WindowConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label runat="server" AssociatedControlID="txturl" Text="URL" />
<asp:TextBox ID="txturl" runat="server" MaxLength="200" />
<asp:Label ID="lbldescription" runat="server" AssociatedControlID="txtdescription" />
<asp:TextBox ID="txtdescription" runat="server" MaxLength="80" />
<asp:Label ID="lblwidth" runat="server" AssociatedControlID="txtwidth" />
<asp:TextBox ID="txtwidth" runat="server" MaxLength="5" />
<asp:Label ID="lblheight" runat="server" AssociatedControlID="txtheight" />
<asp:TextBox ID="txtheight" runat="server" MaxLength="5" />
<asp:Label runat="server" AssociatedControlID="txtusername" Text="Parameter of the user's name" />
<asp:TextBox ID="txtusername" runat="server" MaxLength="100" />
<asp:Label runat="server" AssociatedControlID="txtuserlogin" Text="Parameter of the user's login" />
<asp:TextBox ID="txtuserlogin" runat="server" MaxLength="100" />
<asp:Label runat="server" AssociatedControlID="txtuseremail" Text="Parameter of the user's e-mail" />
<asp:TextBox ID="txtuseremail" runat="server" MaxLength="100" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</asp:Content>
