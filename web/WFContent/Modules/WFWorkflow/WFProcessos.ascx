<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Processos1" %>
<%@ Register TagPrefix="uc" TagName="LorvavexLoader" Src="~/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx" %>
<div id="lorvavexProcessesSection" runat="server"></div>
<asp:Repeater ID="repLinks" runat="server" />
<uc:LorvavexLoader ID="LorvavexLoader" runat="server" />
