<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.FormContainer1" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="vrc" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register Src="~/WFControls/URLPicker.ascx" TagPrefix="uc" TagName="URLPicker" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblSelProcess" runat="server" />
<asp:DropDownList ID="ddlProcess" runat="server" AutoPostBack="true" />
<asp:Label ID="lblselActivity" runat="server" />
<asp:DropDownList ID="ddlActivities" runat="server" />
<asp:Label ID="lblSelEntryPoint" runat="server" />
<asp:DropDownList ID="ddlEntryPoint" runat="server" />
<asp:Label ID="lblUserId" runat="server" />
<wf:UserPicker ID="serviceUser" runat="server" />
<asp:Label ID="lblUrlRedirect" runat="server" />
<uc:URLPicker ID="urlpkURL" runat="server" />
<asp:Label ID="lblEndingText" runat="server" />
<asp:TextBox ID="txtEndingText" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
<vrc:EditorManager ID="EditorManager1" runat="server" />
</form></body></html>
