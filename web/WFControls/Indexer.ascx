<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Indexer" %>
<asp:PlaceHolder ID="phindexer" runat="server" />
