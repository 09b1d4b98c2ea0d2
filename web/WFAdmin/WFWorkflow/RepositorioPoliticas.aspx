<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.RepositorioPoliticas" %>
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
<asp:Literal ID="buscarlbl1" runat="server" />
<input type="hidden" id="scoringlabelinput" runat="server" />
<input type="hidden" id="analiselabelinput" runat="server" />
<input type="hidden" id="newpolicyrepository" runat="server" />
<input type="hidden" id="versionlabelinput" runat="server" />
<input type="hidden" id="publisherrotitleinput" runat="server" />
<input type="hidden" id="publisherromessageinput" runat="server" />
<asp:Literal ID="confirmlabel1" runat="server" />
<asp:Literal ID="cancellabel1" runat="server" />
<asp:Literal ID="confirmlabel2" runat="server" />
<asp:Literal ID="newversionrepository" runat="server" />
<asp:Literal ID="wanttocontinuenewversion" runat="server" />
<asp:Literal ID="cancellabel2" runat="server" />
<asp:Literal ID="confirmlabel3" runat="server" />
<asp:Literal ID="lblcode1" runat="server" />
<asp:Literal ID="lbltile1" runat="server" />
<asp:Literal ID="lbltype" runat="server" />
<asp:Literal ID="lblversion" runat="server" />
<asp:Literal ID="lblpublisher" runat="server" />
<asp:Literal ID="lblpublishdate" runat="server" />
<asp:Literal ID="labelrepositorioregras2" runat="server" />
<asp:Literal ID="lblproccessesthatuse" runat="server" />
<asp:Literal ID="noregistries" runat="server" />
<asp:Literal ID="multipleprocesseslbl" runat="server" />
<asp:Literal ID="lblcadastro" runat="server" />
<asp:Literal ID="lblpoliticas1" runat="server" />
<asp:Literal ID="cancellabel3" runat="server" />
<asp:Literal ID="cancellabel4" runat="server" />
<asp:Literal ID="confirmlabel4" runat="server" />
<asp:Literal ID="cancellabel5" runat="server" />
<asp:Literal ID="confirmlabel5" runat="server" />
<asp:Literal ID="namelabel1" runat="server" />
<input type="text" id="nameinput" runat="server" />
<asp:Literal ID="typeofpolicies" runat="server" />
<asp:Literal ID="labelanalise1" runat="server" />
<asp:Literal ID="labelscoring1" runat="server" />
<asp:Literal ID="labelrepositorioregras1" runat="server" />
<asp:Literal ID="policyvisibleresults" runat="server" />
<asp:Literal ID="lblpoliticas2" runat="server" />
<asp:Literal ID="whatarepolicies" runat="server" />
<asp:Literal ID="emptypolicies" runat="server" />
<asp:Literal ID="labelcreatepolicies1" runat="server" />
<asp:Literal ID="cenarioslabel1" runat="server" />
<asp:Literal ID="whatarescenaries" runat="server" />
<asp:Literal ID="emptyscenaries" runat="server" />
<asp:Literal ID="createscenaries1" runat="server" />
<asp:Literal ID="deletepolicylabel" runat="server" />
<asp:Literal ID="changepolicynamelabel" runat="server" />
<asp:Literal ID="lblpoliticas3" runat="server" />
<asp:Literal ID="policyinfo1" runat="server" />
<input type="hidden" id="inputbuscapolitica" runat="server" />
<input type="text" id="novapoliticainput" runat="server" />
<input type="hidden" id="titlemodalimport" runat="server" />
<asp:Literal ID="loadafilelbl" runat="server" />
<asp:Literal ID="subportaldestinylbl" runat="server" />
<asp:Literal ID="selportaloption" runat="server" />
<asp:Literal ID="cancellabel6" runat="server" />
<asp:Literal ID="importrepoconflitmessagelbl" runat="server" />
<asp:Literal ID="createnewdecisionlbl" runat="server" />
<asp:Literal ID="updatedecisionlbl" runat="server" />
<asp:Literal ID="warningimpot" runat="server" />
<asp:Literal ID="areadestinylbl" runat="server" />
<asp:Literal ID="selareaoption" runat="server" />
<asp:Literal ID="successimport" runat="server" />
</form>
</html>
