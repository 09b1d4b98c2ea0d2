<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.ModuleMetaData" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:PlaceHolder ID="phmetadata" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
