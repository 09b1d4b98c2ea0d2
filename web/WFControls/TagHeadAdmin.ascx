<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.TagHeadAdmin" %>
<%@ Register Src="~/WFControls/Tutorial.ascx" TagPrefix="uc" TagName="Tutorial" %>
<uc:Tutorial ID="Tutorial" runat="server" />
