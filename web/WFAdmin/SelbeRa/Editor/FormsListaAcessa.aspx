<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsListaAcessa" %>
<%@ Register Src="~/WFControls/WebControls/AccessList.ascx" TagPrefix="uc" TagName="AccessList" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<p><asp:CheckBox ID="chkDynamic" runat="server" AutoPostBack="true" /></p>
<asp:PlaceHolder ID="phStatic" runat="server"><uc:AccessList ID="listaacesso" runat="server" /></asp:PlaceHolder>
<asp:PlaceHolder ID="phDynamic" runat="server">
<p><asp:Label ID="lblProcSel" runat="server" /> <asp:DropDownList ID="dplProcSel" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblParamSel" runat="server" /> <asp:DropDownList ID="dplParamSel" runat="server" /></p>
</asp:PlaceHolder>
<p><asp:Button ID="btnSalvar" runat="server" /> <asp:Button ID="btnCancela" runat="server" /></p>
</form>
</body>
</html>
