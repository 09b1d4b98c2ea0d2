<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFPainelTiles" %>
<%@ Register TagPrefix="uc" TagName="WFPainelItems" Src="~/WFContent/Modules/WFWorkflow/PainelItems.ascx" %>
<asp:PlaceHolder ID="phProcesses" runat="server" />
<asp:Literal ID="litprocesses" runat="server" />
<asp:Literal ID="litProcessCount" runat="server" />
<asp:Repeater ID="rptProcesses" runat="server" />
<asp:PlaceHolder ID="phProcessSLA" runat="server" />
<asp:Literal ID="litslaproc" runat="server" />
<asp:Repeater ID="rptSLAProc" runat="server" />
<asp:PlaceHolder ID="phSteps" runat="server" />
<asp:Literal ID="lbletapa" runat="server" />
<asp:Repeater ID="rptSteps" runat="server" />
<asp:PlaceHolder ID="phStepsSLA" runat="server" />
<asp:Literal ID="lblslaetapa" runat="server" />
<asp:Repeater ID="rptSLAStep" runat="server" />
<asp:PlaceHolder ID="phUserProductivity" runat="server" />
<asp:Literal ID="lblprodutividadeusuarios" runat="server" />
<asp:Literal ID="tooltipAttachedLbl" runat="server" />
<asp:Literal ID="tooltipAttached" runat="server" />
<asp:Literal ID="tooltipUnboundLbl" runat="server" />
<asp:Literal ID="tooltipUnbound" runat="server" />
<asp:Repeater ID="rptUsers" runat="server" />
<asp:PlaceHolder ID="phFilter" runat="server" />
<asp:Panel ID="pnlFilter" runat="server" />
<asp:TextBox ID="txtSearchText" runat="server" />
<asp:Button ID="btnsearch" runat="server" />
<uc:WFPainelItems ID="WFPainelItems" runat="server" />
