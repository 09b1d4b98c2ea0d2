<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFUploadFile" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlcontrol" runat="server">
<asp:TextBox ID="hidfileName" runat="server" style="display:none" />
<asp:Panel ID="pnlUpload" runat="server"><telerik:RadAsyncUpload ID="asyncUpload" runat="server" /></asp:Panel>
<asp:Panel ID="pnlFile" runat="server"><asp:PlaceHolder ID="phlnk" runat="server" /><asp:ImageButton ID="btnExcluir" runat="server" AlternateText="x" /></asp:Panel>
</asp:Panel>
