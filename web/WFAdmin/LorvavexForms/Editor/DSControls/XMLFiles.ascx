<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.XMLFiles" %>
<asp:Literal ID="lbltitle" runat="server" />
<asp:RadioButtonList ID="rblFileType" runat="server" AutoPostBack="true"><asp:ListItem Value="file" /><asp:ListItem Value="form" /></asp:RadioButtonList>
<asp:Label ID="lblDSName" runat="server" />
<asp:TextBox ID="txtDSName" runat="server" />
<asp:RegularExpressionValidator ID="vlAlias" runat="server" ControlToValidate="txtDSName" ValidationExpression=".*" />
<div id="pnlXmlFile" runat="server">
<asp:Label ID="lblfilename" runat="server" />
<asp:Label ID="lblXMLFileName" runat="server" />
<asp:FileUpload ID="uplfile" runat="server" />
</div>
<div id="pnlXmlForm" runat="server">
<asp:Label ID="lblXmlForm" runat="server" />
<asp:DropDownList ID="ddlXmlForm" runat="server" />
</div>
