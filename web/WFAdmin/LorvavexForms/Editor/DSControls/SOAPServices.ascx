<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.SOAPServices" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Literal ID="lblTitle" runat="server" />
<asp:Label ID="lblDSName" runat="server" />
<asp:TextBox ID="txtDSName" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtDSName" ValidationExpression=".*" />
<asp:CheckBox ID="chkRunAfterSave" runat="server" />
<asp:Label ID="lblAuth" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" AutoPostBack="true"><asp:ListItem Value="0" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /></asp:RadioButtonList>
<asp:Panel ID="pnlAuthentication" runat="server">
<asp:Label ID="lblAutenticacaoUsuario" runat="server" />
<asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtSOAPUSR" />
<asp:TextBox ID="txtSOAPUSR" runat="server" />
<asp:Label ID="lblAutenticacaoSenha" runat="server" />
<asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSOAPPWD" />
<asp:TextBox ID="txtSOAPPWD" runat="server" TextMode="Password" />
</asp:Panel>
<asp:CheckBox ID="chkUserAgent" runat="server" AutoPostBack="true" />
<asp:Label ID="lblConfigurarUserAgent" runat="server" />
<asp:Panel ID="pnlUserAgent" runat="server">
<asp:Label ID="lblUserAgent" runat="server" />
<asp:TextBox ID="txtUserAgent" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlToggleNivelXml" runat="server">
<asp:CheckBox ID="chkNivelXml" runat="server" AutoPostBack="true" />
<asp:Label ID="lblAlterarNivelXml" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlNivelXml" runat="server">
<asp:Label ID="lblNivelXml" runat="server" />
<asp:TextBox ID="txtNivelXml" runat="server" />
</asp:Panel>
<asp:Label ID="lblUrlWeb" runat="server" />
<asp:TextBox ID="txtServiceURL" runat="server" />
<asp:Button ID="btnLoadService" runat="server" CausesValidation="false" />
<asp:Panel ID="pnlUpload" runat="server">
<asp:Label ID="lblWSDL" runat="server" />
<asp:ImageButton ID="btnExcluir" runat="server" CausesValidation="false" AlternateText="x" />
<telerik:RadAsyncUpload ID="wsdlUpload" runat="server" />
</asp:Panel>
<asp:Label ID="lblMethodsWeb" runat="server" />
<asp:DropDownList ID="ddlMethods" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phParams" runat="server">
<asp:Label ID="lblParams" runat="server" />
<telerik:RadGrid ID="grdParams" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="ParamName"><ItemTemplate><asp:Label ID="lblParamName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ParamType"><ItemTemplate><asp:Label ID="lblParamType" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ExecValue"><ItemTemplate><lfe:FormsFieldsPicker ID="fpkExecValue" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="TestValue"><ItemTemplate><asp:TextBox ID="txtTestValue" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ISREQUIRED"><ItemTemplate><asp:CheckBox ID="chkRequired" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phResultConfig" runat="server">
<asp:Literal ID="litReturn" runat="server" />
<asp:Label ID="lblResult" runat="server" />
<asp:TextBox ID="txtResult" runat="server" TextMode="MultiLine" />
</asp:PlaceHolder>
