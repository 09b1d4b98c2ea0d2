<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Feriados" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lbllocal" runat="server" />
<asp:DropDownList ID="lstlocal" runat="server" />
<telerik:RadCalendar ID="calFeriados" runat="server" />
<div id="divLegenda" runat="server"></div>
<asp:Literal ID="lblholiday" runat="server" />
<asp:Literal ID="lblrholiday" runat="server" />
<asp:LinkButton ID="btnCadastrarFeriado" runat="server" />
<asp:Panel ID="pnlEdicaoFeriado" runat="server" />
<asp:Label ID="lblDataSelecionada" runat="server" />
<asp:TextBox ID="txtDescricao" runat="server" />
<asp:RadioButtonList ID="rdbTipoFeriado" runat="server" />
<asp:LinkButton ID="btnSalvar" runat="server" />
<asp:Panel ID="pnlFeriadosCadastradosMes" runat="server" />
<asp:Label ID="lblFeriadosCadastradosMes" runat="server" />
<asp:Label ID="lblNoRecords" runat="server" />
<asp:Repeater ID="rptFeriadosMes" runat="server" />
</form>
</html>
