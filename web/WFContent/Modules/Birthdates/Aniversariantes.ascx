<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Birthdates" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<telerik:RadRotator ID="MainRotator" runat="server"><ItemTemplate>
<asp:PlaceHolder ID="phfoto" runat="server" /><asp:PlaceHolder ID="phnome" runat="server" />
<asp:Label ID="lblaniversario" runat="server" /><asp:Label ID="lbldiasemana" runat="server" /><asp:Label ID="lblSetor" runat="server" />
</ItemTemplate></telerik:RadRotator>
<telerik:RadGrid ID="MainGrid" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn><ItemTemplate><asp:PlaceHolder ID="phfoto" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:PlaceHolder ID="phnome" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblaniversario" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lbldiasemana" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:Label ID="lblSetor" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
