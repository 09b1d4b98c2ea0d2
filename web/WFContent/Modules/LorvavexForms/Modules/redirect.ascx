<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.Redirect" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<uc:WFPagePicker ID="WFPagePicker" runat="server" />
