<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsListaAcessa" %>
<%@ Register Src="~/WFControls/WebControls/AccessList.ascx" TagPrefix="uc" TagName="AccessList" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:CheckBox ID="chkDynamic" runat="server" />
<asp:PlaceHolder ID="phStatic" runat="server" />
<uc:AccessList ID="listaacesso" runat="server" />
<asp:PlaceHolder ID="phDynamic" runat="server" />
<asp:Label ID="lblProcSel" runat="server" />
<asp:DropDownList ID="dplProcSel" runat="server" />
<asp:Label ID="lblParamSel" runat="server" />
<asp:DropDownList ID="dplParamSel" runat="server" />
<asp:Button ID="btnSalvar" runat="server" />
<asp:Button ID="btnCancela" runat="server" />
</form>
</body>
</html>
