<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.CustomLogin" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<wf:ExtendedPanel ID="pnlLoginControl" runat="server">
<asp:Literal ID="litChangeMessage" runat="server" />
<wf:ExtendedPanel ID="pnlLogin" runat="server">
<asp:Label ID="lbllogin" runat="server" />
<asp:TextBox ID="txtlogin" runat="server" />
<asp:RequiredFieldValidator ID="reqLoginReset" runat="server" ControlToValidate="txtlogin" ValidationGroup="Login" />
</wf:ExtendedPanel>
<asp:Label ID="lblpwd" runat="server" />
<asp:TextBox ID="txtpwd" runat="server" TextMode="Password" />
<asp:PlaceHolder ID="pnlChange" runat="server">
<asp:Label ID="lblpwdchg" runat="server" />
<asp:TextBox ID="txtpwdchg" runat="server" TextMode="Password" />
<asp:CompareValidator ID="vlpwdconf2" runat="server" ControlToValidate="txtpwdchg" ControlToCompare="txtpwdconf" ValidationGroup="Login" />
<asp:Label ID="lblpwdconf" runat="server" />
<asp:TextBox ID="txtpwdconf" runat="server" TextMode="Password" />
<asp:CompareValidator ID="vlpwdconf" runat="server" ControlToValidate="txtpwdconf" ControlToCompare="txtpwdchg" ValidationGroup="Login" />
</asp:PlaceHolder>
<asp:CheckBox ID="chkremember" runat="server" />
<asp:LinkButton ID="lnkRetrieve" runat="server" ValidationGroup="Login" />
<asp:Panel ID="pnReset" runat="server"><asp:LinkButton ID="lnkReset" runat="server" OnClick="lnkReset_Click" ValidationGroup="Login" /></asp:Panel>
<asp:Button ID="btnok" runat="server" ValidationGroup="Login" />
</wf:ExtendedPanel>
