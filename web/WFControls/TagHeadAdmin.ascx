<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.TagHeadAdmin" %>
<%@ Register Src="~/WFControls/Tutorial.ascx" TagPrefix="uc" TagName="Tutorial" %>
<link rel="stylesheet" type="text/css" href="/theme/admin" />
<script type="text/javascript" src="/theme/scripts"></script>
<uc:Tutorial ID="Tutorial" runat="server" />
