<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ControlValidation" MasterPageFile="EditorModal.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:PlaceHolder ID="phValidationType" runat="server">
<p><asp:Label ID="lblValidationType" runat="server" /> <asp:DropDownList ID="ddlValidationType" runat="server">
<asp:ListItem Value="NONE" />
<asp:ListItem Value="REGEXEXPRESSION" />
<asp:ListItem Value="CPF" Text="CPF" />
<asp:ListItem Value="CNPJ" Text="CNPJ" />
</asp:DropDownList></p>
<p><asp:Label ID="lblRegexValidation" runat="server" /> <asp:TextBox ID="txtRegexValidation" runat="server" /></p>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phDateRange" runat="server">
<p><asp:Label ID="lblDateStart" runat="server" /> <asp:TextBox ID="txtDateStart" runat="server" /></p>
<p><asp:Label ID="lblDateEnd" runat="server" /> <asp:TextBox ID="txtDateEnd" runat="server" /></p>
</asp:PlaceHolder>
<asp:PlaceHolder ID="phValueRange" runat="server">
<p><asp:Label ID="lblMinValue" runat="server" /> <asp:TextBox ID="txtMinValue" runat="server" /></p>
<p><asp:Label ID="lblMaxValue" runat="server" /> <asp:TextBox ID="txtMaxValue" runat="server" /></p>
</asp:PlaceHolder>
<p><asp:Label ID="lblValidacaoMsg" runat="server" /> <asp:TextBox ID="txtValidacaoMsg" runat="server" /></p>
<asp:Button ID="btnOK" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</asp:Content>
