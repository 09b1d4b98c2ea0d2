<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.PopupConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label runat="server" AssociatedControlID="txturl" Text="URL" />
<asp:TextBox ID="txturl" runat="server" MaxLength="150" />
<asp:Label ID="lblwidth" runat="server" AssociatedControlID="txtwidth" />
<asp:TextBox ID="txtwidth" runat="server" MaxLength="10" />
<asp:RequiredFieldValidator ID="reqwidth" runat="server" ControlToValidate="txtwidth" Text="*" />
<asp:CompareValidator ID="cmpwidth" runat="server" ControlToValidate="txtwidth" Operator="DataTypeCheck" Type="Integer" Text="*" />
<asp:Label ID="lblheight" runat="server" AssociatedControlID="txtheight" />
<asp:TextBox ID="txtheight" runat="server" MaxLength="10" />
<asp:RequiredFieldValidator ID="reqheight" runat="server" ControlToValidate="txtheight" Text="*" />
<asp:CompareValidator ID="cmpheight" runat="server" ControlToValidate="txtheight" Operator="DataTypeCheck" Type="Integer" Text="*" />
<asp:Label ID="lblstart" runat="server" />
<wf:DatePicker ID="dpkstart" runat="server" />
<asp:TextBox ID="txtstarttime" runat="server" />
<asp:RegularExpressionValidator ID="vlstarttime" runat="server" ControlToValidate="txtstarttime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" />
<asp:Label ID="lblend" runat="server" />
<wf:DatePicker ID="dpkend" runat="server" />
<asp:TextBox ID="txtendtime" runat="server" />
<asp:RegularExpressionValidator ID="vlendtime" runat="server" ControlToValidate="txtendtime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</asp:Content>
