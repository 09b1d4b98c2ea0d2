<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.FilesTiles" %>
<%@ Register Src="~/WFContent/Modules/Files/FileItem.ascx" TagPrefix="uc" TagName="FileItem" %>
<div id="lorvavexFiles" runat="server">
<asp:Repeater ID="repFiles" runat="server"><ItemTemplate><uc:FileItem ID="fiFile" runat="server" /></ItemTemplate></asp:Repeater>
</div>
