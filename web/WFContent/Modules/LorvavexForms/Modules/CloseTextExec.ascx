<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.CloseTextExec" %>
<asp:PlaceHolder ID="phText" runat="server" />
<asp:HiddenField ID="hidIdentifier" runat="server" />
<asp:Button ID="btnClose" runat="server" />
