<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsDataSources" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server"><Scripts><asp:ScriptReference Path="/WFResources/Themes/js/wf-admin.js" /></Scripts></asp:ScriptManager>
<asp:PlaceHolder ID="pnlDataSource" runat="server">
<h4><asp:Literal ID="lblDataSource" runat="server" /></h4>
<p><asp:Label ID="lblNomeProcedure" runat="server" /> <asp:DropDownList ID="dplNomeProc" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblParametroSaidaText" runat="server" /> <asp:DropDownList ID="dplParamSaidaText" runat="server" /> <asp:CheckBox ID="chkDistinctText" runat="server" /></p>
<p><asp:Label ID="lblParametroSaidaValue" runat="server" /> <asp:DropDownList ID="dplParamSaidaValue" runat="server" /> <asp:CheckBox ID="chkDistinctValue" runat="server" /></p>
</asp:PlaceHolder>
<asp:PlaceHolder ID="pnlSel" runat="server">
<h4><asp:Literal ID="lblSelecao" runat="server" /></h4>
<p><asp:Label ID="lblProcSel" runat="server" /> <asp:DropDownList ID="dplProcSel" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblParamSel" runat="server" /> <asp:DropDownList ID="dplParamSel" runat="server" /></p>
</asp:PlaceHolder>
<asp:PlaceHolder ID="pnlAutoComplete" runat="server">
<h4><asp:Literal ID="lblAutoComplete" runat="server" /></h4>
<p><asp:Label ID="lblProcComplete" runat="server" /> <asp:DropDownList ID="dplProcComplete" runat="server" AutoPostBack="true" /></p>
<p><asp:Label ID="lblParamComplete" runat="server" /> <asp:DropDownList ID="dplParamComplete" runat="server" /></p>
</asp:PlaceHolder>
<p><asp:Label ID="lblErro" runat="server" /></p>
<p><asp:Button ID="btnOk" runat="server" /> <asp:Button ID="btnCancel" runat="server" /></p>
</form>
</body>
</html>
