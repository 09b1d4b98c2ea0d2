<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Markers" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lblmarkerstitle" runat="server" />
<asp:Label ID="lblmarkers" runat="server" />
<asp:Repeater ID="rptMarkers" runat="server">
<ItemTemplate><div>
<asp:PlaceHolder ID="phname" runat="server" /><asp:HiddenField ID="hidName" runat="server" />
<input type="checkbox" id="chkupdate" runat="server" /> <asp:Label ID="lblupdate" runat="server" />
<asp:Label ID="lblperiod" runat="server" /> <asp:TextBox ID="txtperiod" runat="server" />
<asp:Label ID="lblwindow" runat="server" /> <asp:TextBox ID="txtStart" runat="server" /><asp:Label ID="lblTo" runat="server" /><asp:TextBox ID="txtEnd" runat="server" />
<asp:Button ID="btnUpdate" runat="server" /> <asp:Label ID="lblwarning" runat="server" />
</div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnsave" runat="server" />
</form>
</html>
