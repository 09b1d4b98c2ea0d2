<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ConfirmaDecisao" %>
<asp:Panel ID="pnlconfirma" runat="server" />
<asp:Label ID="lblpwd" runat="server" />
<asp:TextBox ID="txtpdw" runat="server" />
<asp:Button ID="btnok" runat="server" />
