<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Meeting" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register Src="~/WFContent/Modules/WFWorkflow/EmailEdit.ascx" TagPrefix="uc" TagName="EmailEdit" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:CheckBox ID="chkconteudo" runat="server" />
<asp:CheckBox ID="chkdestinatarios" runat="server" />
<asp:Label ID="lblsender" runat="server" />
<asp:TextBox ID="txtsender" runat="server" />
<asp:Label ID="lblStartDate" runat="server" />
<wfs:LorvavexContextList ID="ddlStartDate" runat="server" />
<asp:Label ID="lblEndDate" runat="server" />
<wfs:LorvavexContextList ID="ddlEndDate" runat="server" />
<asp:Label ID="lblLocation" runat="server" />
<wfs:LorvavexContextList ID="ddlLocation" runat="server" />
<uc:EmailEdit ID="EmailInfo" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
