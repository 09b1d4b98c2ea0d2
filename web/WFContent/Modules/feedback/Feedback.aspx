<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.FeedbackEdit" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lblsubject" runat="server" />
<asp:TextBox ID="txtsubject" runat="server" MaxLength="100" />
<asp:RequiredFieldValidator ID="reqsubject" runat="server" ControlToValidate="txtsubject" />
<asp:Label ID="lblemail" runat="server" />
<asp:TextBox ID="txtemail" runat="server" MaxLength="200" />
<asp:RequiredFieldValidator ID="reqemail" runat="server" ControlToValidate="txtemail" />
<asp:RegularExpressionValidator ID="vlemail" runat="server" ControlToValidate="txtemail" ValidationExpression="[^@\s,]+@[^@\s,]+(\s*,\s*[^@\s,]+@[^@\s,]+)*" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
