<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.FormSettings" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<asp:Literal ID="litTitle" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txttitulo" runat="server" />
<asp:RequiredFieldValidator ID="obrtitulo" runat="server" ControlToValidate="txttitulo" />
<asp:Label ID="lblapelido" runat="server" />
<asp:TextBox ID="txtapelido" runat="server" />
<asp:RequiredFieldValidator ID="obrapelido" runat="server" ControlToValidate="txtapelido" />
<asp:RegularExpressionValidator ID="vlapelido" runat="server" ControlToValidate="txtapelido" ValidationExpression="[A-Za-z][A-Za-z0-9_]*" />
<asp:CheckBox ID="chkWorkflow" runat="server" />
<asp:PlaceHolder ID="phFormsConfigs" runat="server">
<asp:Label ID="lblOkButton" runat="server" />
<asp:TextBox ID="txtOKText" runat="server" />
<asp:CheckBox ID="chkAllowPartialSave" runat="server" />
<asp:Label ID="lblPartialButton" runat="server" />
<asp:TextBox ID="txtPartialText" runat="server" />
<asp:Label ID="lblValidationValue" runat="server" />
<lfe:FormsContextPicker ID="ctxValidationValue" runat="server" />
<asp:Label ID="lblValidationMessage" runat="server" />
<lfe:FormsContextPicker ID="ctxValidationMessage" runat="server" />
</asp:PlaceHolder>
<asp:Label ID="lblError" runat="server" />
<asp:Button ID="btnok" runat="server" />
