<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.FormImport" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Panel ID="pnlselecao" runat="server">
<asp:Label ID="lbldestino" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:Label ID="lblcarregue" runat="server" />
<telerik:RadAsyncUpload ID="asyncUpload" runat="server" />
<asp:LinkButton ID="lnkUploaded" runat="server" Text="OK" />
</asp:Panel>
<asp:Panel ID="pnlUpdate" runat="server" Visible="false">
<asp:Label ID="lbldestUpd" runat="server" />
<asp:Label ID="lblareaUpd" runat="server" />
<asp:Label ID="foundForm" runat="server" />
<asp:Label ID="formName" runat="server" />
<asp:Label ID="foundAlias" runat="server" />
<asp:Label ID="formAlias" runat="server" />
<asp:Label ID="lblupdate" runat="server" />
<asp:Button ID="btnUpdateYes" runat="server" Visible="false" />
<asp:Button ID="btnUpdateNo" runat="server" Visible="false" />
</asp:Panel>
<asp:Panel ID="pnlMapping" runat="server" Visible="false">
<asp:Label ID="lblDestMapping" runat="server" />
<asp:Label ID="lblareaMapping" runat="server" />
<asp:Label ID="lblImpFile" runat="server" />
<asp:Label ID="lblFileName" runat="server" />
<asp:Label ID="lblFormTitle" runat="server" />
<asp:Label ID="lblimpFormName" runat="server" />
<asp:RequiredFieldValidator ID="reqFileName" runat="server" ControlToValidate="txtImpFormName" />
<asp:TextBox ID="txtImpFormName" runat="server" />
<asp:Label ID="lblFormAlias" runat="server" />
<asp:Label ID="lblimpFormAlias" runat="server" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtImpFormAlias" />
<asp:TextBox ID="txtImpFormAlias" runat="server" />
<asp:RegularExpressionValidator ID="valAlias" runat="server" ControlToValidate="txtImpFormAlias" ValidationExpression=".*" />
<asp:PlaceHolder ID="phMapping" runat="server">
<asp:Label ID="lblmapeamento" runat="server" />
<asp:Repeater ID="rptMapeamento" runat="server"><ItemTemplate><asp:Label ID="lblRoleName" runat="server" /><asp:HiddenField ID="hidRoleId" runat="server" /><asp:HiddenField ID="hidRoleGUID" runat="server" /><asp:DropDownList ID="ddlRoles" runat="server" /></ItemTemplate></asp:Repeater>
</asp:PlaceHolder>
<asp:Button ID="btnImport" runat="server" Visible="false" />
</asp:Panel>
<input type="button" id="btncancelimp" runat="server" />
</asp:Content>
