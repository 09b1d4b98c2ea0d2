<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.HierarquiaSet1" %>
<asp:Label ID="lbltitulo" runat="server" />
<asp:DropDownList ID="ddlGrupos" runat="server" />
<asp:Button ID="btnOK" runat="server" />
