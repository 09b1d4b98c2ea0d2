<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Feriados" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label ID="lbllocal" runat="server" AssociatedControlID="lstlocal" />
<asp:DropDownList ID="lstlocal" runat="server" AutoPostBack="true" />
<telerik:RadCalendar ID="calFeriados" runat="server" />
<div id="divLegenda" runat="server">
<span class="cell-single-holiday"><asp:Literal ID="lblholiday" runat="server" /></span>
<span class="cell-recurrent-holiday"><asp:Literal ID="lblrholiday" runat="server" /></span>
</div>
<asp:LinkButton ID="btnCadastrarFeriado" runat="server" Text="+" />
<asp:Panel ID="pnlEdicaoFeriado" runat="server">
<asp:Label ID="lblDataSelecionada" runat="server" />
<asp:TextBox ID="txtDescricao" runat="server" />
<asp:RadioButtonList ID="rdbTipoFeriado" runat="server">
<asp:ListItem Value="F" />
<asp:ListItem Value="FR" />
</asp:RadioButtonList>
<asp:LinkButton ID="btnSalvar" runat="server" Text="OK" />
</asp:Panel>
<asp:Panel ID="pnlFeriadosCadastradosMes" runat="server">
<asp:Label ID="lblFeriadosCadastradosMes" runat="server" />
<asp:Label ID="lblNoRecords" runat="server" />
<asp:Repeater ID="rptFeriadosMes" runat="server">
<ItemTemplate>
<div><asp:LinkButton ID="btnMonth" runat="server" CommandName="EditHoliday" CommandArgument='<%# Eval("Id") %>' /><asp:Label ID="lblHolidayDescription" runat="server" />
<asp:LinkButton ID="btnRemoveHoliday" runat="server" CommandName="RemoveHoliday" CommandArgument='<%# Eval("Id") %>' Text="&#10005;" /></div>
</ItemTemplate>
</asp:Repeater>
</asp:Panel>
</form>
</html>
