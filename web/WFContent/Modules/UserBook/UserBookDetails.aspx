<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserBookDetails" MasterPageFile="~/WFContent/Modules/ModulePopup.Master" %>
<%@ Register TagPrefix="vrc" Namespace="DrataVia.ValdaRex.Controls" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<vrc:UserAvatar ID="avatar" runat="server" />
<asp:Repeater ID="rptFields" runat="server"><ItemTemplate><div><span class="title"><%# HttpUtility.HtmlEncode((string)Eval("Key")) %></span> <span class="value"><%# HttpUtility.HtmlEncode((string)Eval("Value")) %></span></div></ItemTemplate></asp:Repeater>
</asp:Content>
