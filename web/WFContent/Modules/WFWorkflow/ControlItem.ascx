<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ControlItem" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:UpdatePanel ID="pnlObservers" runat="server" Visible="false" UpdateMode="Conditional"><ContentTemplate>
<asp:Panel ID="groupObservers" runat="server" CssClass="control-group">
<asp:Timer ID="refreshTimer" runat="server" Interval="3000" Enabled="false" />
<h3><asp:Literal ID="lblobserv" runat="server" /></h3>
<asp:PlaceHolder ID="phExecObs" runat="server">
<div><asp:Label ID="lblFilterobs" runat="server" AssociatedControlID="ddlFilterobs" /> <asp:DropDownList ID="ddlFilterobs" runat="server" /></div>
<div><asp:Label ID="lblcriacao" runat="server" /> <wf:DatePicker ID="datefrom" runat="server" /> <asp:Label ID="lblto" runat="server" /> <wf:DatePicker ID="dateto" runat="server" /></div>
<div><asp:CheckBox ID="chkFinished" runat="server" /></div>
<div><asp:Label ID="lblrole" runat="server" /> <wf:AccessList ID="listaAcesso" runat="server" /></div>
<asp:Button ID="btnobserv" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phWaitOBS" runat="server" Visible="false"><asp:Label ID="lblWaitMessage" runat="server" /></asp:PlaceHolder>
</asp:Panel>
</ContentTemplate></asp:UpdatePanel>
<asp:UpdatePanel ID="pnlReassign" runat="server" Visible="false" UpdateMode="Conditional"><ContentTemplate>
<asp:Panel ID="groupReassign" runat="server" CssClass="control-group">
<asp:Timer ID="refreshAssignTimer" runat="server" Interval="3000" Enabled="false" />
<h3><asp:Literal ID="lblReassign" runat="server" /></h3>
<asp:PlaceHolder ID="phExecReassign" runat="server">
<div><asp:Label ID="lblFromUser" runat="server" /> <wf:UserPicker ID="usrFrom" runat="server" /></div>
<div><asp:Label ID="lblToUser" runat="server" /> <wf:UserPicker ID="usrTo" runat="server" /></div>
<div><asp:Label ID="lblprocess" runat="server" AssociatedControlID="ddlprocess" /> <asp:DropDownList ID="ddlprocess" runat="server" /></div>
<asp:Button ID="btnAssign" runat="server" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="phWaitReassign" runat="server" Visible="false"><asp:Label ID="lblWaitReassignMessage" runat="server" /></asp:PlaceHolder>
</asp:Panel>
</ContentTemplate></asp:UpdatePanel>
<asp:UpdatePanel ID="pnlRestart" runat="server" Visible="false" UpdateMode="Conditional"><ContentTemplate>
<asp:Panel ID="groupRestart" runat="server" CssClass="control-group">
<h3><asp:Literal ID="lblTitRestart" runat="server" /></h3>
<div><asp:Label ID="lblSelProcess" runat="server" AssociatedControlID="ddlRstProcess" /> <asp:DropDownList ID="ddlRstProcess" runat="server" /></div>
<div><asp:Label ID="lblfindItem" runat="server" AssociatedControlID="txtItemId" /> <asp:TextBox ID="txtItemId" runat="server" />
<asp:RegularExpressionValidator ID="vlItemId" runat="server" ControlToValidate="txtItemId" ValidationExpression="\d+" Display="Dynamic" ValidationGroup="restart" />
<asp:Button ID="btnSearch" runat="server" ValidationGroup="restart" /></div>
<asp:Label ID="lblItemInfo" runat="server" />
<asp:Label ID="lblSearchResult" runat="server" />
<div><asp:Label ID="lblSelStep" runat="server" AssociatedControlID="ddlSteps" Visible="false" /> <asp:DropDownList ID="ddlSteps" runat="server" Visible="false" /></div>
<asp:Button ID="btnRestart" runat="server" ValidationGroup="restart" />
</asp:Panel>
</ContentTemplate></asp:UpdatePanel>
