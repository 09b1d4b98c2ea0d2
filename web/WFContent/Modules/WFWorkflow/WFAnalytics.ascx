<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.WFAnalytics" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<%@ Register TagPrefix="uc" TagName="WFPainel" Src="~/WFContent/Modules/WFWorkflow/WFPainel.ascx" %>
<uc:WFPainel ID="Painel" runat="server" Visible="false" />
<asp:Panel ID="pnlBusca" runat="server" CssClass="wabusca">
<asp:Panel ID="pnlBuscaSimples" runat="server" DefaultButton="btnBusca">
<asp:TextBox ID="txtBusca" runat="server" />
<asp:Button ID="btnBusca" runat="server" Text="OK" />
<asp:PlaceHolder ID="lnkAvancada" runat="server"><asp:LinkButton ID="searchtoggle" runat="server" CssClass="advsearch" /></asp:PlaceHolder>
</asp:Panel>
<asp:Panel ID="pnlBuscaAvancada" runat="server" CssClass="wabusca-avancada" Visible="false">
<div id="started1" runat="server"><asp:CheckBox ID="chkstarted" runat="server" Checked="true" AutoPostBack="true" OnCheckedChanged="chkitens_Changed" /></div>
<asp:Panel ID="pnlStarted" runat="server" CssClass="waperiod">
<asp:Label ID="lblPeriodStarted" runat="server" AssociatedControlID="ddlPeriodStarted" /> <asp:DropDownList ID="ddlPeriodStarted" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPeriod_OnTextChanged" />
<asp:Label ID="lblDtIntervalStarted" runat="server" />
<asp:Label ID="lblFromStarted" runat="server" Visible="false" /> <wf:DatePicker ID="datefromstarted" runat="server" Visible="false" />
<asp:Label ID="lblUntilStarted" runat="server" Visible="false" /> <wf:DatePicker ID="datetostarted" runat="server" Visible="false" />
</asp:Panel>
<div id="finished1" runat="server"><asp:CheckBox ID="chkfinished" runat="server" AutoPostBack="true" OnCheckedChanged="chkitens_Changed" /></div>
<asp:Panel ID="pnlFinished" runat="server" CssClass="waperiod">
<asp:Label ID="lblPeriodFinished" runat="server" AssociatedControlID="ddlPeriodFinished" /> <asp:DropDownList ID="ddlPeriodFinished" runat="server" AutoPostBack="true" OnSelectedIndexChanged="ddlPeriod_OnTextChanged" />
<asp:Label ID="lblDtIntervalFinished" runat="server" />
<asp:Label ID="lblFromFinished" runat="server" Visible="false" /> <wf:DatePicker ID="datefromfinished" runat="server" Visible="false" />
<asp:Label ID="lblUntilFinished" runat="server" Visible="false" /> <wf:DatePicker ID="datetofinished" runat="server" Visible="false" />
</asp:Panel>
<asp:Button ID="btnBuscaAdv" runat="server" OnClick="CarregaLista" />
</asp:Panel>
</asp:Panel>
<asp:UpdatePanel ID="pnlAreaTrabalho" runat="server"><ContentTemplate>
<asp:Timer ID="contentTimer" runat="server" Enabled="false" />
<asp:Panel ID="pnlListType" runat="server" CssClass="watiles">
<div id="ProcessTile" runat="server"><asp:LinkButton ID="lnkProcess" runat="server" OnClick="listType_Click"><asp:Label ID="lblProcess" runat="server" /> <asp:Label ID="ProcessWM" runat="server" /> <asp:Label ID="lblProcessCount" runat="server" /></asp:LinkButton></div>
<div id="GroupsTile" runat="server"><asp:LinkButton ID="lnkGroups" runat="server" OnClick="listType_Click"><asp:Label ID="lblGroups" runat="server" /> <asp:Label ID="GroupsWM" runat="server" /> <asp:Label ID="lblGroupsCount" runat="server" /></asp:LinkButton></div>
<div id="UsersTile" runat="server"><asp:LinkButton ID="lnkUsers" runat="server" OnClick="listType_Click"><asp:Label ID="lblUsers" runat="server" /> <asp:Label ID="UsersWM" runat="server" /> <asp:Label ID="lblUsersCount" runat="server" /></asp:LinkButton></div>
</asp:Panel>
<asp:Panel ID="pnlBreadcrumb" runat="server" CssClass="wabreadcrumb">
<asp:HiddenField ID="hddLevel1Id" runat="server" />
<asp:HiddenField ID="hddLevel2Id" runat="server" />
<asp:LinkButton ID="lnkLevel2" runat="server" CommandName="Level2" Visible="false" />
<asp:Label ID="lblLevel1Spacer" runat="server" Text=" / " Visible="false" />
<asp:LinkButton ID="lnkLevel3" runat="server" CommandName="Level3" Visible="false" />
<asp:Label ID="lblLevel2Spacer" runat="server" Text=" / " Visible="false" />
<asp:Label ID="lblLevel1" runat="server" />
</asp:Panel>
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="hidGrafico" runat="server" />
<telerik:RadToolTipManager ID="myTooltipManager" runat="server" />
<telerik:RadWindowManager ID="CustomWindowManager" runat="server" />
<telerik:RadWindow ID="WFListCustom" runat="server" />
<wf:LorvavexGrid ID="grdProcesses" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSortCommand="grid_SortCommandClick"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="PROCESSNAME" SortExpression="ProcessName"><ItemTemplate><asp:LinkButton ID="lnkProcessName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="PROCESSOWNERS"><ItemTemplate><asp:Label ID="lblOwners" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ACTIVEITEMSCOUNT" DataField="ActiveItemsCount" SortExpression="ActiveItemsCount" />
<telerik:GridBoundColumn UniqueName="CLOSEDITEMSCOUNT" DataField="ClosedItemsCount" SortExpression="ClosedItemsCount" />
</Columns></MasterTableView></wf:LorvavexGrid>
<wf:LorvavexGrid ID="grdProcessSteps" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSortCommand="grid_SortCommandClick" Visible="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="STEPNAME" SortExpression="StepName"><ItemTemplate><asp:LinkButton ID="lnkStepName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="STEPOWNERS"><ItemTemplate><asp:Label ID="lblOwners" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMSCOUNT" DataField="ItemsCount" SortExpression="ItemsCount" />
<telerik:GridBoundColumn UniqueName="EXECUTIONCOUNT" DataField="ExecutionCount" SortExpression="ExecutionCount" />
</Columns></MasterTableView></wf:LorvavexGrid>
<wf:LorvavexGrid ID="grdRoles" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSortCommand="grid_SortCommandClick" Visible="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="ROLENAME" SortExpression="RoleName"><ItemTemplate><asp:LinkButton ID="lnkRoleName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ATTACHEDITEMCOUNT" DataField="AttachedItemCount" SortExpression="AttachedItemCount" />
<telerik:GridBoundColumn UniqueName="UNATTACHEDITEMCOUNT" DataField="UnattachedItemCount" SortExpression="UnattachedItemCount" />
</Columns></MasterTableView></wf:LorvavexGrid>
<wf:LorvavexGrid ID="grdRoleUsers" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSortCommand="grid_SortCommandClick" Visible="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="USERNAME" SortExpression="UserName"><ItemTemplate><asp:LinkButton ID="lnkUserName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ATTACHEDITEMCOUNT" DataField="AttachedItemCount" SortExpression="AttachedItemCount" />
<telerik:GridBoundColumn UniqueName="UNATTACHEDITEMCOUNT" DataField="UnattachedItemCount" SortExpression="UnattachedItemCount" />
</Columns></MasterTableView></wf:LorvavexGrid>
<wf:LorvavexGrid ID="grdUserRequests" runat="server" AutoGenerateColumns="false" AllowSorting="true" AllowMultiRowSelection="true" OnSortCommand="grid_SortCommandClick" OnItemDataBound="Requests_ItemDataBound" Visible="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="SELECAO"><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /><asp:HiddenField ID="hiddenitemid" runat="server" /><asp:HiddenField ID="hiddenetiid" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ITEMWORKFLOWID" DataField="ItemWorkflowId" SortExpression="ItemWorkflowId" />
<telerik:GridTemplateColumn UniqueName="ITEMNAME" SortExpression="ItemName"><ItemTemplate><asp:HyperLink ID="itemLink" runat="server" /> <asp:Label ID="lblItemOwners" runat="server" CssClass="item-owner" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="PROCESSNAME" DataField="ProcessName" SortExpression="ProcessName" />
<telerik:GridBoundColumn UniqueName="STEPNAME" DataField="StepName" SortExpression="StepName" />
<telerik:GridTemplateColumn UniqueName="STEPASSIGNEDUSERS"><ItemTemplate><asp:Label ID="lblOwners" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ELAPSEDTIME" SortExpression="ElapsedTime"><ItemTemplate><asp:Label ID="lblElapsedTime" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ISACTIVE" SortExpression="IsActive"><ItemTemplate><asp:Label ID="lblIsActive" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ISSTEPACTIVE" SortExpression="IsStepActive"><ItemTemplate><asp:Label ID="lblIsStepActive" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="PROCESSSLANAME" SortExpression="ProcessSLAValue"><ItemTemplate><asp:Panel ID="pnlBackProcess" runat="server"><asp:Literal ID="lblProcessSLAName" runat="server" /></asp:Panel></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="STEPSLANAME" SortExpression="StepSLAValue"><ItemTemplate><asp:Panel ID="pnlBackStep" runat="server"><asp:Literal ID="lblStepSLAName" runat="server" /></asp:Panel></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></wf:LorvavexGrid>
<wf:LorvavexGrid ID="grdUsers" runat="server" AutoGenerateColumns="false" AllowSorting="true" OnSortCommand="grid_SortCommandClick" Visible="false"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="USERNAME" SortExpression="UserName"><ItemTemplate><asp:LinkButton ID="lnkUserName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="ATTACHEDITEMCOUNT" DataField="AttachedItemCount" SortExpression="AttachedItemCount" />
<telerik:GridBoundColumn UniqueName="UNATTACHEDITEMCOUNT" DataField="UnattachedItemCount" SortExpression="UnattachedItemCount" />
</Columns></MasterTableView></wf:LorvavexGrid>
<div class="waactions">
<asp:Button ID="btnexport" runat="server" />
<asp:Button ID="btndelitems" runat="server" Visible="false" />
<asp:Button ID="btnfinishitems" runat="server" Visible="false" />
<asp:Button ID="btndetach" runat="server" Visible="false" />
</div>
</ContentTemplate><Triggers><asp:PostBackTrigger ControlID="btnexport" /></Triggers></asp:UpdatePanel>
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
