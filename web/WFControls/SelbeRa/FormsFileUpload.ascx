<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsFileUpload" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlUpload" runat="server" />
<telerik:RadAsyncUpload ID="asyncUpload" runat="server" />
<asp:Label ID="lblConcatName" runat="server" />
<asp:Panel ID="pnlFile" runat="server" />
<table id="Table1" runat="server"><tr><td></td></tr></table>
<asp:ImageButton ID="btnExcluir" runat="server" />
<asp:HyperLink ID="lnkIcon" runat="server" />
<asp:PlaceHolder ID="phFileLink" runat="server" />
<asp:TextBox ID="hidFileName" runat="server" />
