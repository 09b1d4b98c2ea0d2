<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.LorvavexItem" %>
<html>
<head runat="server"></head>
<form id="form1" runat="server">
<asp:Literal ID="codigolbl" runat="server" />
<asp:Literal ID="itemidinfo" runat="server" />
<asp:Literal ID="etapalbl" runat="server" />
<asp:Literal ID="etapainfo" runat="server" />
<asp:PlaceHolder ID="phsubprocess" runat="server" />
<asp:Label ID="lblSubProcessTitle" runat="server" />
<asp:Label ID="lblSubProcess" runat="server" />
<asp:LinkButton ID="btnClose" runat="server" />
<asp:Repeater ID="rptTabs" runat="server" />
<input type="hidden" id="scrollPos" runat="server" />
<asp:HiddenField ID="hidDecisionClicked" runat="server" />
<asp:Label ID="lblTabTitle" runat="server" />
<asp:PlaceHolder ID="phExec" runat="server" />
<asp:PlaceHolder ID="phDetails" runat="server" />
<asp:LinkButton ID="lnkClose" runat="server" />
<input type="hidden" id="hidSIId" runat="server" />
</form>
</html>
