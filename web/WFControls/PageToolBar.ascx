<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.PageToolbar" %>
<asp:Panel ID="pnlconfig" runat="server" />
<asp:Label ID="lbltoolbartitle" runat="server" />
<input id="btnexpand" runat="server" type="button" value="Expand" namekey="expand" />
<input id="btncollapse" runat="server" type="button" value="Collapse" namekey="collapse" />
<asp:Label ID="lblmodule" runat="server" />
<asp:DropDownList ID="lstmodules" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:DropDownList ID="lstareas" runat="server" />
<asp:PlaceHolder ID="phcontainer" runat="server" />
<asp:Label ID="lblcontainer" runat="server" />
<asp:DropDownList ID="lstcontainers" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" />
<asp:Label ID="lbldates" runat="server" />
<asp:DropDownList ID="lstdates" runat="server" />
<asp:Button ID="btninsert" runat="server" Text="Insert" namekey="insert" />
<input id="btnbrowse" runat="server" type="button" value="Browse" namekey="browse" />
<input id="btntest" runat="server" type="button" value="Test" namekey="test" />
<asp:Button ID="btnpublish" runat="server" Text="Publish" namekey="publish" />
<asp:Panel ID="pnlapprove" runat="server" />
<asp:Label ID="lblapprovetitle" runat="server" />
<asp:Button ID="btnapprove" runat="server" Text="Approve" namekey="approve" />
<input id="btnreport" runat="server" type="button" value="Report" />
