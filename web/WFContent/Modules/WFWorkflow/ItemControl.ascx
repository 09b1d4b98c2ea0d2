<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.ItemControl" %>
<%@ Register TagPrefix="uc" TagName="ControlItem" Src="~/WFContent/Modules/WFWorkflow/ControlItem.ascx" %>
<uc:ControlItem ID="ControlItem" runat="server" />
