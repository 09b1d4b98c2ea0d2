<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.GPSSettings" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<div id="rootbody" runat="server">
<asp:Literal ID="lblGpsViews" runat="server" />
<div id="ddAdd" runat="server">
<asp:LinkButton ID="btAdd" runat="server" OnClick="Add_Click" />
</div>
<asp:Repeater ID="rptViews" runat="server">
<ItemTemplate><div><asp:LinkButton ID="lnkView" runat="server" OnClick="DisplayView_Click" CommandArgument='<%# Eval("Id") %>' CssClass='<%# Eval("Css") %>' Text='<%# Eval("Name") %>' /> <%# Eval("Provider") %></div></ItemTemplate>
</asp:Repeater>
<asp:Panel ID="phGpsTypes" runat="server" Visible="false">
<asp:Literal ID="lblGpsChooseType" runat="server" />
<asp:Repeater ID="rptProviders" runat="server">
<ItemTemplate><div><asp:LinkButton ID="lnkProvider" runat="server" OnClick="Add_Click" CommandArgument='<%# Eval("Id") %>' Text='<%# Eval("Name") %>' /></div></ItemTemplate>
</asp:Repeater>
</asp:Panel>
<asp:Panel ID="phConfigGps" runat="server">
<asp:LinkButton ID="tabDef" runat="server" CommandArgument="0" OnClick="tab_Click" />
<asp:LinkButton ID="tabSet" runat="server" CommandArgument="1" OnClick="tab_Click" />
<asp:LinkButton ID="tabPre" runat="server" CommandArgument="2" OnClick="tab_Click" />
<asp:MultiView ID="mvPages" runat="server">
<asp:View ID="vwDef" runat="server">
<asp:Label ID="lbName" runat="server" AssociatedControlID="txtName" />
<asp:TextBox ID="txtName" runat="server" />
<asp:LinkButton ID="lnkSetDefault" runat="server" OnClick="SetDefault_Click" />
<asp:Label ID="lbType" runat="server" />
<asp:Literal ID="viewType" runat="server" />
<asp:Label ID="lbAccess" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
</asp:View>
<asp:View ID="vwSet" runat="server">
<asp:PlaceHolder ID="phSettings" runat="server" />
</asp:View>
<asp:View ID="vwPre" runat="server">
<asp:Literal ID="gpsPreview" runat="server" />
</asp:View>
</asp:MultiView>
<asp:Button ID="btSave" runat="server" OnClick="btSave_Click" />
<asp:Button ID="btRemove" runat="server" OnClick="btRemove_Click" />
</asp:Panel>
<asp:Label ID="lbMessage" runat="server" />
</div>
</form>
</html>
