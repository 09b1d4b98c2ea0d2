<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.RepositorioRegras" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Literal ID="lnkadd" runat="server" />
<asp:Literal ID="lnkdelete" runat="server" />
<asp:Literal ID="lnkdownload" runat="server" />
<asp:Literal ID="lnkupload" runat="server" />
<asp:Label ID="lblsubportal" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:Literal ID="cancellabel1" runat="server" />
<asp:Literal ID="confirmlabel1" runat="server" />
<asp:Literal ID="cancellabel2" runat="server" />
<asp:Literal ID="confirmlabel2" runat="server" />
<asp:Literal ID="successimport" runat="server" />
<asp:Literal ID="multiplepolicylbl" runat="server" />
<input type="hidden" id="titlemodalimport" runat="server" />
<asp:Literal ID="loadafilelbl" runat="server" />
<asp:Literal ID="subportaldestinylbl" runat="server" />
<asp:Literal ID="selportaloption" runat="server" />
<asp:Literal ID="cancellabel3" runat="server" />
<asp:Literal ID="importrepoconflitmessagelbl" runat="server" />
<asp:Literal ID="createnewdecisionlbl" runat="server" />
<asp:Literal ID="updatedecisionlbl" runat="server" />
<asp:Literal ID="areadestinylbl" runat="server" />
<asp:Literal ID="selareaoption" runat="server" />
<asp:Literal ID="lblcadastro" runat="server" />
<asp:Literal ID="lblparametros" runat="server" />
<asp:Literal ID="lblregras" runat="server" />
<asp:Literal ID="cancellabel4" runat="server" />
<asp:Literal ID="cancellabel5" runat="server" />
<asp:Literal ID="confirmlabel4" runat="server" />
<asp:Literal ID="cancellabel6" runat="server" />
<asp:Literal ID="confirmlabel5" runat="server" />
<asp:Literal ID="labelcreaterules1" runat="server" />
<asp:Literal ID="lblselectparameter" runat="server" />
<asp:Literal ID="lblselectoperator" runat="server" />
<asp:Literal ID="cancellabel7" runat="server" />
<asp:Literal ID="confirmlabel3" runat="server" />
<input type="text" id="novaregrainput" runat="server" />
</form>
</html>
