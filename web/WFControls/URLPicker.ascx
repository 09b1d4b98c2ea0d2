<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.URLPicker" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<asp:TextBox ID="txturl" runat="server" />
<uc:WFPagePicker ID="URLPagePicker" runat="server" />
