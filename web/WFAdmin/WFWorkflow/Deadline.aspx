<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Deadline" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Label runat="server" AssociatedControlID="txtProcesso" Text="Processo" /> <asp:TextBox ID="txtProcesso" runat="server" />
<asp:Label runat="server" AssociatedControlID="txtDataInicio" Text="Data inicial" /> <asp:TextBox ID="txtDataInicio" runat="server" />
<asp:Button ID="btnListar" runat="server" Text="Listar" OnClick="btnListar_Click" />
<asp:Button ID="btnLimpar" runat="server" Text="Limpar" OnClick="btnLimpar_Click" />
<asp:Button ID="btnAtualizar" runat="server" Text="Atualizar" OnClick="btnAtualizar_Click" />
<asp:GridView ID="gridItens" runat="server" />
</form>
</html>
