<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Classifieds" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Repeater ID="repclassifieds" runat="server"><ItemTemplate>
<asp:HyperLink ID="editlink" runat="server" />
<asp:ImageButton ID="btndel" runat="server" />
<asp:HyperLink ID="lnkthumbnail" runat="server"><asp:Image ID="imgthumbnail" runat="server" /></asp:HyperLink>
<asp:HyperLink ID="lnktitle" runat="server" />
<asp:Label ID="lblprice" runat="server" />
<asp:HyperLink ID="lnkusername" runat="server" />
</ItemTemplate><FooterTemplate><table><tr id="pager" runat="server" visible="false"><td><asp:Label ID="lblpagina" runat="server" /><asp:Repeater ID="rptpager" runat="server"><ItemTemplate><asp:LinkButton ID="lnkpage" runat="server" /></ItemTemplate></asp:Repeater></td></tr></table></FooterTemplate></asp:Repeater>
<wf:WindowManager ID="classifiedsDetail" runat="server" />
<telerik:RadWindow ID="rwClassifiedsDetail" runat="server" />
