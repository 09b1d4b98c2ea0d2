<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.EventEdit" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register Src="~/WFControls/ImagePicker.ascx" TagPrefix="uc" TagName="ImagePicker" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" MaxLength="80" />
<asp:RequiredFieldValidator ID="reqtitle" runat="server" ControlToValidate="txttitle" />
<asp:Label ID="lblbegin" runat="server" />
<wf:DatePicker ID="dtbegin" runat="server" />
<asp:Label ID="lblend" runat="server" />
<wf:DatePicker ID="dtend" runat="server" />
<asp:Label ID="lbllocal" runat="server" Text="Place" />
<asp:TextBox ID="txtlocal" runat="server" MaxLength="50" />
<asp:Label ID="lbldescription" runat="server" />
<asp:TextBox ID="txtdescription" runat="server" TextMode="MultiLine" MaxLength="200" />
<asp:Label ID="lblimage" runat="server" />
<uc:ImagePicker ID="imgevent" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
