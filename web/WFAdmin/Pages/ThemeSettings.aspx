<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.ThemeSettings" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<telerik:RadTabStrip ID="tsTabs" runat="server" MultiPageID="mpPages" SelectedIndex="0">
  <Tabs>
    <telerik:RadTab ID="tabModel" runat="server" PageViewID="pvModel" />
    <telerik:RadTab ID="tabCSS" runat="server" PageViewID="pvCSS" Text="CSS" />
  </Tabs>
</telerik:RadTabStrip>
<telerik:RadMultiPage ID="mpPages" runat="server" SelectedIndex="0">
  <telerik:RadPageView ID="pvModel" runat="server">
    <h3><asp:Literal ID="litModel" runat="server" /></h3>
    <p><asp:Label ID="lblsitetitle" runat="server" AssociatedControlID="txttitle" /> <asp:TextBox ID="txttitle" runat="server" /></p>
    <p><asp:Label ID="lblcontainer" runat="server" AssociatedControlID="lstcontainer" /> <asp:DropDownList ID="lstcontainer" runat="server" /></p>
    <p><asp:Label ID="lbltemplate" runat="server" AssociatedControlID="lsttemplates" /> <asp:DropDownList ID="lsttemplates" runat="server" /></p>
    <p><asp:Label ID="lblTheme" runat="server" AssociatedControlID="lstthemes" /> <asp:DropDownList ID="lstthemes" runat="server" /> <wf:ColorPicker ID="cpkcustomtheme" runat="server" /></p>
    <p><asp:Literal ID="litThemeDesc" runat="server" /></p>
    <h3><asp:Literal ID="litLogo" runat="server" /></h3>
    <p><asp:FileUpload ID="upLogo" runat="server" /> <asp:Button ID="btAddLogo" runat="server" /></p>
    <asp:Repeater ID="rptLogos" runat="server">
      <ItemTemplate>
        <div class="logo">
          <label><input type="radio" name="selected-logo" value='<%# Eval("value") %>' <%# Eval("checked") %> /> <img src='<%# Eval("path") %>' alt='<%# Eval("name") %>' /> <%# Eval("name") %> (<%# Eval("size") %>)</label>
          <asp:LinkButton ID="lnkdelete" runat="server" Text="Excluir" CommandArgument='<%# "delete:" + Eval("value") %>' Visible='<%# Eval("value").ToString() != "" %>' />
        </div>
      </ItemTemplate>
    </asp:Repeater>
  </telerik:RadPageView>
  <telerik:RadPageView ID="pvCSS" runat="server">
    <h3><asp:Literal ID="litCustomCss" runat="server" /></h3>
    <p><asp:Literal ID="litCustomCssDesc" runat="server" /></p>
    <asp:TextBox ID="txtCustom" runat="server" TextMode="MultiLine" Rows="20" Columns="100" />
  </telerik:RadPageView>
</telerik:RadMultiPage>
<p><asp:Label ID="msg" runat="server" /></p>
<asp:Button ID="btnok" runat="server" Text="Salvar" />
</asp:Content>
