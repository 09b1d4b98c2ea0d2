<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.Files2" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register Src="~/WFContent/Modules/Files/FileEdit.ascx" TagPrefix="uc" TagName="FileEdit" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<telerik:RadTabStrip ID="configTabs" runat="server" MultiPageID="configPages"><Tabs><telerik:RadTab ID="tabSettings" runat="server" /><telerik:RadTab ID="tabFiles" runat="server" Value="files" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="configPages" runat="server">
<telerik:RadPageView ID="pgSettings" runat="server">
<asp:CheckBox ID="chkShowCreator" runat="server" />
<asp:CheckBox ID="chkShowDate" runat="server" />
<asp:CheckBox ID="chkShowDescription" runat="server" />
<asp:CheckBox ID="chkShowCategory" runat="server" />
<asp:CheckBox ID="chkDirectLink" runat="server" />
<asp:CheckBox ID="chkUseGallery" runat="server" />
<asp:PlaceHolder ID="phGallery" runat="server" />
<asp:Label ID="lblGallery" runat="server" />
<asp:DropDownList ID="ddlGallery" runat="server" />
<asp:PlaceHolder ID="phCustom" runat="server" />
<asp:CheckBox ID="chkSyncRemove" runat="server" />
<asp:Label ID="lblFolder" runat="server" />
<asp:TextBox ID="txtFolder" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</telerik:RadPageView>
<telerik:RadPageView ID="pgFiles" runat="server">
<uc:FileEdit ID="feEditor" runat="server" />
<asp:GridView ID="grdFiles" runat="server" AutoGenerateColumns="false"><Columns>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkEditFile" runat="server" CommandName="EditFile" CommandArgument='<%# Eval("Id") %>' Text='<%# Eval("Name") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="Creation" />
<asp:BoundField DataField="Creator" />
<asp:BoundField DataField="Category" />
<asp:BoundField DataField="Description" />
</Columns></asp:GridView>
</telerik:RadPageView>
</telerik:RadMultiPage>
</asp:Content>
