<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.GPSSettings" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<div id="rootbody" runat="server"></div>
<asp:Literal ID="lblGpsViews" runat="server" />
<div id="ddAdd" runat="server"></div>
<asp:LinkButton ID="btAdd" runat="server" />
<asp:Repeater ID="rptViews" runat="server" />
<asp:Panel ID="phGpsTypes" runat="server" />
<asp:Literal ID="lblGpsChooseType" runat="server" />
<asp:Repeater ID="rptProviders" runat="server" />
<asp:Panel ID="phConfigGps" runat="server" />
<asp:LinkButton ID="tabDef" runat="server" />
<asp:LinkButton ID="tabSet" runat="server" />
<asp:LinkButton ID="tabPre" runat="server" />
<asp:MultiView ID="mvPages" runat="server" />
<asp:Label ID="lbName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:LinkButton ID="lnkSetDefault" runat="server" />
<asp:Label ID="lbType" runat="server" />
<asp:Literal ID="viewType" runat="server" />
<asp:Label ID="lbAccess" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:View ID="vwSet" runat="server" />
<asp:PlaceHolder ID="phSettings" runat="server" />
<asp:Literal ID="gpsPreview" runat="server" />
<asp:Button ID="btSave" runat="server" />
<asp:Button ID="btRemove" runat="server" />
<asp:Label ID="lbMessage" runat="server" />
</form>
</html>
