<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.ModuleConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register Src="~/WFControls/Indexer.ascx" TagPrefix="uc" TagName="Indexer" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" />
<asp:Label ID="lblcss" runat="server" />
<asp:TextBox ID="txtcss" runat="server" />
<asp:Label ID="lblheight" runat="server" />
<asp:TextBox ID="txtheight" runat="server" />
<asp:Label ID="lblwidth" runat="server" />
<asp:TextBox ID="txtwidth" runat="server" />
<asp:Label ID="lblstart" runat="server" />
<wf:DatePicker ID="dpkstart" runat="server" />
<asp:TextBox ID="txtstarttime" runat="server" />
<asp:RegularExpressionValidator ID="vlstarttime" runat="server" ControlToValidate="txtstarttime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d( ?[AaPp][Mm])?" />
<asp:Label ID="lblend" runat="server" />
<wf:DatePicker ID="dpkend" runat="server" />
<asp:TextBox ID="txtendtime" runat="server" />
<asp:RegularExpressionValidator ID="vlendtime" runat="server" ControlToValidate="txtendtime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d( ?[AaPp][Mm])?" />
<asp:Label ID="lblcontainer" runat="server" />
<asp:DropDownList ID="lstcontainer" runat="server" />
<asp:PlaceHolder ID="indexcontrol" runat="server" />
<asp:Label ID="lblindex" runat="server" />
<uc:Indexer ID="idxIndexer" runat="server" />
<asp:Label ID="lblreaders" runat="server" />
<wf:AccessList ID="lstreaders" runat="server" />
<asp:Label ID="lbleditors" runat="server" />
<wf:AccessList ID="lsteditors" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
