<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.RSSFeeds" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblfiltros" runat="server" />
<asp:Label ID="lblcategory" runat="server" />
<asp:DropDownList ID="lstcategory" runat="server" />
<asp:Label ID="lblrecords" runat="server" />
<asp:TextBox ID="txtcounter" runat="server" />
<asp:RegularExpressionValidator ID="valrecords" runat="server" ControlToValidate="txtcounter" ValidationExpression="\d+" Text="*" />
<asp:Label ID="lbluser" runat="server" />
<wf:UserPicker ID="userpicker" runat="server" />
<asp:Label ID="lblobs" runat="server" />
<asp:Button ID="btncreate" runat="server" />
<asp:Label ID="lbllink" runat="server" />
<asp:HyperLink ID="lnkrss" runat="server" />
</asp:Content>
