<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.RegraCondicao" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<asp:Panel ID="pnlConditionPart" runat="server">
<asp:HiddenField ID="hidItemOrder" runat="server" />
<asp:HiddenField ID="hidItemOperator" runat="server" />
<asp:Panel ID="pnlOperator" runat="server">
<asp:Label ID="lblOperator" runat="server" />
<asp:LinkButton ID="btnDelCondition" runat="server" CausesValidation="false" />
</asp:Panel>
<asp:Label ID="lblIF" runat="server" />
<wfs:LorvavexContextList ID="ddlPart1" runat="server" AutoPostBack="true" />
<asp:Label ID="lblIS" runat="server" />
<asp:DropDownList ID="ddlOperator" runat="server" AutoPostBack="true" />
<asp:Panel ID="pnlPart2" runat="server">
<asp:Label ID="lblVALUE" runat="server" />
<wfs:LorvavexContextList ID="ddlPart2" runat="server" />
</asp:Panel>
<asp:Button ID="btnAddAnd" runat="server" CausesValidation="false" />
<asp:Button ID="btnAddOr" runat="server" CausesValidation="false" />
</asp:Panel>
