<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.GalleryEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblAvisosGerais" runat="server" />
<asp:ValidationSummary ID="vsuGeral" runat="server" />
<telerik:RadTabStrip ID="PainelTabs" runat="server"><Tabs><telerik:RadTab ID="Galeria" runat="server" /><telerik:RadTab ID="Imagem" runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="Tabs" runat="server">
<telerik:RadPageView ID="TabGaleria" runat="server">
<asp:Label ID="lblGaleria" runat="server" />
<asp:TextBox ID="txtGaleria" runat="server" />
<asp:RequiredFieldValidator ID="obrTituloGaleria" runat="server" ControlToValidate="txtGaleria" ValidationGroup="Galeria" />
<asp:Label ID="lblGalleryPath" runat="server" />
<asp:TextBox ID="txtGalleryPath" runat="server" />
<asp:RequiredFieldValidator ID="obrGalleryPath" runat="server" ControlToValidate="txtGalleryPath" ValidationGroup="Galeria" />
</telerik:RadPageView>
<telerik:RadPageView ID="TabImagem" runat="server">
<asp:Button ID="btnNewItem" runat="server" CausesValidation="false" />
<asp:Panel ID="pnlEditItem" runat="server" Visible="false">
<asp:Label ID="lblOrdem" runat="server" />
<asp:TextBox ID="txtOrdem" runat="server" />
<asp:RequiredFieldValidator ID="obrOrdem" runat="server" ControlToValidate="txtOrdem" ValidationGroup="Item" />
<asp:RegularExpressionValidator ID="vlOrdem" runat="server" ControlToValidate="txtOrdem" ValidationGroup="Item" ValidationExpression="\d+" />
<asp:Label ID="lblTitulo" runat="server" />
<asp:TextBox ID="txtTitulo" runat="server" />
<asp:Label ID="lblDescricao" runat="server" />
<asp:TextBox ID="txtDescricao" runat="server" />
<asp:Label ID="lblItem" runat="server" />
<asp:FileUpload ID="uplGalleryItem" runat="server" />
<asp:RequiredFieldValidator ID="obrItem" runat="server" ControlToValidate="uplGalleryItem" ValidationGroup="Item" />
<asp:CustomValidator ID="valFileFormat" runat="server" OnServerValidate="valFileFormat_Validate" ValidationGroup="Item" />
<asp:Button ID="btnAdicionarItem" runat="server" ValidationGroup="Item" />
<asp:Button ID="btnCancelarEdicaoItem" runat="server" CausesValidation="false" />
</asp:Panel>
<telerik:RadGrid ID="gridImagem" runat="server" AutoGenerateColumns="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn><ItemTemplate><asp:HyperLink ID="hypImagem" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:ImageButton ID="btnedit" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn><ItemTemplate><asp:ImageButton ID="btndelete" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn DataField="Order" />
<telerik:GridBoundColumn DataField="Title" />
</Columns></MasterTableView></telerik:RadGrid>
</telerik:RadPageView>
</telerik:RadMultiPage>
<asp:Button ID="btnNextStepImagem" runat="server" ValidationGroup="Galeria" />
<asp:Button ID="btnBackStepGaleria" runat="server" CausesValidation="false" />
<asp:Button ID="btnConcluir" runat="server" CausesValidation="false" />
<asp:Button ID="btnConfirmar" runat="server" ValidationGroup="Galeria" />
<asp:Button ID="btnCancelar" runat="server" CausesValidation="false" />
</asp:Content>
