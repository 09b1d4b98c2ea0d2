<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.RESTServices" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Literal ID="lblTitle" runat="server" />
<asp:Label ID="lblDSName" runat="server" />
<asp:TextBox ID="txtDSName" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtDSName" ValidationExpression=".*" />
<asp:CheckBox ID="chkRunAfterSave" runat="server" />
<asp:Literal ID="litMain" runat="server" />
<asp:Label ID="lblURL" runat="server" />
<asp:RequiredFieldValidator ID="reqURL" runat="server" ControlToValidate="txtURL" />
<asp:TextBox ID="txtURL" runat="server" />
<asp:RadioButtonList ID="rdlTipoAutenticacao" runat="server" AutoPostBack="true"><asp:ListItem Value="0" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /></asp:RadioButtonList>
<asp:Panel ID="pnlAuthentication" runat="server">
<asp:Label ID="lblAutenticacaoUsuario" runat="server" />
<asp:RequiredFieldValidator ID="rfvUsuario" runat="server" ControlToValidate="txtSOAPUSR" />
<asp:TextBox ID="txtSOAPUSR" runat="server" />
<asp:Label ID="lblAutenticacaoSenha" runat="server" />
<asp:RequiredFieldValidator ID="rfvSenha" runat="server" ControlToValidate="txtSOAPPWD" />
<asp:TextBox ID="txtSOAPPWD" runat="server" TextMode="Password" />
</asp:Panel>
<asp:Panel ID="pnlCertificate" runat="server">
<asp:Label ID="lblCertificate" runat="server" />
<asp:DropDownList ID="ddlCertificates" runat="server" />
<asp:RequiredFieldValidator ID="rfvCertificate" runat="server" ControlToValidate="ddlCertificates" />
</asp:Panel>
<asp:Label ID="lblMethod" runat="server" />
<asp:DropDownList ID="ddlMethod" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtMethod" runat="server" />
<asp:Label ID="lblContentType" runat="server" />
<asp:DropDownList ID="ddlContentType" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtContentType" runat="server" />
<asp:PlaceHolder ID="phBody" runat="server">
<asp:Label ID="lblcontent" runat="server" />
<asp:RequiredFieldValidator ID="reqContent" runat="server" ControlToValidate="txtContent" />
<asp:TextBox ID="txtContent" runat="server" TextMode="MultiLine" />
</asp:PlaceHolder>
<asp:Literal ID="litParams" runat="server" />
<asp:Label ID="lblParams" runat="server" />
<asp:Button ID="btnAddParam" runat="server" CausesValidation="false" />
<telerik:RadGrid ID="grdParams" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="ParamName"><ItemTemplate><asp:TextBox ID="txtParamName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ExecValue"><ItemTemplate><lfe:FormsFieldsPicker ID="fpkExecValue" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="TestValue"><ItemTemplate><asp:TextBox ID="txtTestValue" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ISREQUIRED"><ItemTemplate><asp:CheckBox ID="chkRequired" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="DEL"><ItemTemplate><asp:ImageButton ID="btnDel" runat="server" CausesValidation="false" AlternateText="x" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:Literal ID="litHeaders" runat="server" />
<asp:DropDownList ID="ddlHeaders" runat="server" />
<asp:Button ID="btnAddHeader" runat="server" CausesValidation="false" />
<telerik:RadGrid ID="grdHeaders" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="ParamName"><ItemTemplate><asp:TextBox ID="txtParamName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ExecValue"><ItemTemplate><lfe:FormsFieldsPicker ID="fpkExecValue" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="TestValue"><ItemTemplate><asp:TextBox ID="txtTestValue" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ISREQUIRED"><ItemTemplate><asp:CheckBox ID="chkRequired" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="DEL"><ItemTemplate><asp:ImageButton ID="btnDel" runat="server" CausesValidation="false" AlternateText="x" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:PlaceHolder ID="phResultConfig" runat="server">
<asp:Literal ID="litReturn" runat="server" />
<asp:CheckBox ID="chkResult" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phResult" runat="server">
<asp:Label ID="lblResult" runat="server" />
<asp:TextBox ID="txtResult" runat="server" TextMode="MultiLine" />
</asp:PlaceHolder>
</asp:PlaceHolder>
