<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.PageImport" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register Src="~/WFControls/WebControls/AccessList.ascx" TagPrefix="wc" TagName="AccessList" %>
<%@ Register Src="~/WFControls/WFAccessList.ascx" TagPrefix="uc" TagName="WFAccessList" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Panel ID="pnlUpload" runat="server">
<asp:Label ID="lblArea" runat="server" />
<uc:WFPagePicker ID="portalPicker" runat="server" ShowArea="true" AddSelect="true" />
<asp:Label ID="lblUpload" runat="server" />
<telerik:RadAsyncUpload ID="fuArquivo" runat="server" />
<asp:Button ID="btnOk" runat="server" Text="OK" />
<input id="btnCancelUpload" runat="server" type="button" />
</asp:Panel>
<asp:Panel ID="pnlUpdate" runat="server" Visible="false">
<asp:Label ID="lblUpdate" runat="server" />
<asp:DropDownList ID="lstPages" runat="server" />
<asp:Button ID="btnOkUpdate" runat="server" Text="OK" />
<input id="btnCancelUpdate" runat="server" type="button" />
</asp:Panel>
<asp:Panel ID="pnlImport" runat="server" Visible="false">
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:RequiredFieldValidator ID="reqAlias" runat="server" ControlToValidate="txtAlias" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtAlias" ValidationExpression="[A-Za-z0-9_-]+" />
<asp:Label ID="lblTitle" runat="server" />
<asp:TextBox ID="txTtitle" runat="server" />
<asp:RequiredFieldValidator ID="reqTitle" runat="server" ControlToValidate="txTtitle" />
<asp:Label ID="lblKeywords" runat="server" />
<wf:TextArea ID="txtKeywords" runat="server" />
<asp:Label ID="lblMetatags" runat="server" />
<wf:TextArea ID="txtMetatags" runat="server" />
<asp:Label ID="lblReaders" runat="server" />
<uc:WFAccessList ID="Readers" runat="server" />
<asp:Label ID="lblEditors" runat="server" />
<wc:AccessList ID="Editors" runat="server" />
<asp:CheckBox ID="chkLocal" runat="server" />
<asp:Button ID="btnImport" runat="server" />
<input id="btnCancel" runat="server" type="button" />
</asp:Panel>
</asp:Content>
