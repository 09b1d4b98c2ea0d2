<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.Procedures" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Literal ID="lblTitle" runat="server" />
<asp:Label ID="lblDSName" runat="server" />
<asp:TextBox ID="txtDSName" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtDSName" ValidationExpression=".*" />
<asp:CheckBox ID="chkRunAfterSave" runat="server" />
<asp:Label ID="lblconnection" runat="server" />
<asp:DropDownList ID="lstconnection" runat="server" />
<asp:Label ID="lblprocname" runat="server" />
<asp:TextBox ID="txtprocname" runat="server" />
<asp:Button ID="btnconfig" runat="server" />
<asp:RequiredFieldValidator ID="obrprocname" runat="server" ControlToValidate="txtprocname" />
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
