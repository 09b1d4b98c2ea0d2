<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.MenuEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register Src="~/WFControls/ImagePicker.ascx" TagPrefix="uc" TagName="ImagePicker" %>
<%@ Register Src="~/WFControls/URLPicker.ascx" TagPrefix="uc" TagName="URLPicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<telerik:RadTabStrip ID="menutab" runat="server" MultiPageID="menupages"><Tabs><telerik:RadTab /><telerik:RadTab /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="menupages" runat="server"><telerik:RadPageView ID="MnuConfig" runat="server" /><telerik:RadPageView ID="MnuItems" runat="server" /></telerik:RadMultiPage>
<asp:Label ID="lblportaltit" runat="server" />
<asp:Label ID="lblportal" runat="server" />
<asp:Label ID="lblalias" runat="server" />
<asp:TextBox ID="txtalias" runat="server" />
<asp:RequiredFieldValidator ID="reqalias" runat="server" ControlToValidate="txtalias" />
<asp:RegularExpressionValidator ID="vlalias" runat="server" ControlToValidate="txtalias" ValidationExpression="[A-Za-z0-9_-]+" />
<asp:Label ID="lbleditors" runat="server" />
<wf:AccessList ID="lsteditors" runat="server" />
<asp:Label ID="lblreaders" runat="server" />
<wf:AccessList ID="lstreaders" runat="server" />
<asp:Label ID="lbllanguages" runat="server" />
<asp:TextBox ID="txtlanguages" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
<asp:ImageButton ID="btnaddroot" runat="server" />
<asp:Label ID="lblroot" runat="server" />
<telerik:RadTreeView ID="menutree" runat="server" DataSourceID="DSMenuItems" DataTextField="Text"><ContextMenus><telerik:RadTreeViewContextMenu ID="CTXMENU" runat="server"><Items><telerik:RadMenuItem Value="EDIT" Text="Edit" /><telerik:RadMenuItem Value="ADDCHILD" Text="Add child" /><telerik:RadMenuItem Value="DELETE" Text="Delete" /></Items></telerik:RadTreeViewContextMenu></ContextMenus></telerik:RadTreeView>
<wf:MenuDataSource ID="DSMenuItems" runat="server" />
<table><tr><td id="ItemEdit" runat="server"></td></tr></table>
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" />
<asp:Label ID="iconimagelabel" runat="server" />
<asp:RadioButton ID="simplesmenuitem" runat="server" />
<asp:RadioButton ID="patternicon" runat="server" />
<asp:RadioButton ID="customicon" runat="server" />
<asp:Label ID="lblimage" runat="server" />
<uc:ImagePicker ID="ItemImage" runat="server" />
<asp:Label ID="lblicone" runat="server" />
<asp:TextBox ID="iconinput" runat="server" />
<asp:Label ID="lbldescription" runat="server" />
<asp:TextBox ID="txtdescription" runat="server" />
<asp:Label ID="lblopen" runat="server" />
<asp:DropDownList ID="cmbopen" runat="server" />
<asp:Label ID="lblitreaders" runat="server" />
<wf:AccessList ID="Readers" runat="server" />
<asp:Label ID="lblurl" runat="server" />
<uc:URLPicker ID="ItemURL" runat="server" />
<asp:Label ID="lbllanguage" runat="server" />
<asp:TextBox ID="txtlanguage" runat="server" />
<asp:Label ID="lbllocal" runat="server" />
<asp:CheckBox ID="chklocal" runat="server" />
<asp:Label ID="lblnamekey" runat="server" />
<asp:TextBox ID="txtnamekey" runat="server" />
<asp:Button ID="btnokitem" runat="server" />
<asp:Button ID="btncancelitem" runat="server" />
</asp:Content>
