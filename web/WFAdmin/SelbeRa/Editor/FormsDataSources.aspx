<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.FormsDataSources" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:PlaceHolder ID="pnlDataSource" runat="server" />
<asp:Literal ID="lblDataSource" runat="server" />
<asp:Label ID="lblNomeProcedure" runat="server" />
<asp:DropDownList ID="dplNomeProc" runat="server" />
<asp:Label ID="lblParametroSaidaText" runat="server" />
<asp:DropDownList ID="dplParamSaidaText" runat="server" />
<asp:CheckBox ID="chkDistinctText" runat="server" />
<asp:Label ID="lblParametroSaidaValue" runat="server" />
<asp:DropDownList ID="dplParamSaidaValue" runat="server" />
<asp:CheckBox ID="chkDistinctValue" runat="server" />
<asp:PlaceHolder ID="pnlSel" runat="server" />
<asp:Literal ID="lblSelecao" runat="server" />
<asp:Label ID="lblProcSel" runat="server" />
<asp:DropDownList ID="dplProcSel" runat="server" />
<asp:Label ID="lblParamSel" runat="server" />
<asp:DropDownList ID="dplParamSel" runat="server" />
<asp:PlaceHolder ID="pnlAutoComplete" runat="server" />
<asp:Literal ID="lblAutoComplete" runat="server" />
<asp:Label ID="lblProcComplete" runat="server" />
<asp:DropDownList ID="dplProcComplete" runat="server" />
<asp:Label ID="lblParamComplete" runat="server" />
<asp:DropDownList ID="dplParamComplete" runat="server" />
<asp:Label ID="lblErro" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</form>
</body>
</html>
