<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.RunProcess" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:HiddenField ID="hidAlias" runat="server" />
<asp:Label ID="lblSelProcess" runat="server" />
<asp:DropDownList ID="ddlProcess" runat="server" AutoPostBack="true" />
<asp:Label ID="lblStartPoint" runat="server" />
<asp:DropDownList ID="ddlStartPoint" runat="server" />
<asp:Label ID="lblUserId" runat="server" />
<wf:UserPicker ID="upkUser" runat="server" />
<asp:CheckBox ID="chkUseCurrentUser" runat="server" />
