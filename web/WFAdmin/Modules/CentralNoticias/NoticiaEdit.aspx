<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.NoticiaEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register Src="~/WFControls/WFAccessList.ascx" TagPrefix="uc" TagName="WFAccessList" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txttitulo" runat="server" MaxLength="250" />
<asp:RequiredFieldValidator ID="reqtitulo" runat="server" ControlToValidate="txttitulo" />
<asp:Label ID="lblsubtitulo" runat="server" Text="Subtitle" />
<asp:TextBox ID="txtsubtitulo" runat="server" MaxLength="250" />
<asp:Label ID="lblolho" runat="server" Text="Lead" />
<asp:TextBox ID="txtolho" runat="server" TextMode="MultiLine" />
<asp:Label ID="lblfonte" runat="server" Text="Source" />
<asp:TextBox ID="txtfonte" runat="server" MaxLength="250" />
<asp:Label ID="lblconteudo" runat="server" />
<telerik:RadEditor ID="radconteudo" runat="server" />
<asp:Label ID="lblimgolho" runat="server" Text="Lead image" />
<asp:HyperLink ID="lnkimgolho" runat="server" Target="_blank" />
<asp:FileUpload ID="fupimgolho" runat="server" />
<asp:Label ID="lblimgbanner" runat="server" Text="Banner image" />
<asp:HyperLink ID="lnkimgbanner" runat="server" Target="_blank" />
<asp:FileUpload ID="fupimgbanner" runat="server" />
<asp:Label ID="lblinicio" runat="server" />
<wf:DatePicker ID="dtinicio" runat="server" />
<asp:Label ID="lblfinal" runat="server" />
<wf:DatePicker ID="dtfinal" runat="server" />
<asp:CheckBox ID="chkdestaque" runat="server" Text="Highlight" />
<asp:Label ID="lbleditorias" runat="server" />
<asp:CheckBoxList ID="lsteditorias" runat="server" />
<asp:Label ID="lblreaders" runat="server" />
<uc:WFAccessList ID="lstreaders" runat="server" />
<asp:Label ID="lblpage" runat="server" />
<uc:WFPagePicker ID="pagepicker" runat="server" ShowArea="true" ShowPage="true" AddSelect="true" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
