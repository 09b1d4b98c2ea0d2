<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.PopupPreset" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html>
<head runat="server"></head>
<script type="text/javascript" src="../../WFResources/Themes/js/wf-admin.js"></script>
<form id="form1" runat="server">
<asp:Label ID="lblTelaItem" runat="server" />
<asp:Label ID="lblNome" runat="server" />
<asp:TextBox ID="txtNome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtNome" />
<asp:CheckBox ID="chkIsDefault" runat="server" />
<asp:Label ID="lblShowSections" runat="server" />
<telerik:RadListBox ID="lstSecoesOut" runat="server" />
<telerik:RadListBox ID="lstSecoesIn" runat="server" />
<asp:CheckBox ID="chkStepSLA" runat="server" />
<asp:CheckBox ID="chkShowTabs" runat="server" />
<asp:Label ID="lblattachments" runat="server" />
<asp:CheckBox ID="chkShowData" runat="server" />
<asp:CheckBox ID="chkIsolateAttachments" runat="server" />
<asp:CheckBox ID="chkAttHistory" runat="server" />
<asp:CheckBox ID="chkAttGroupTypes" runat="server" />
<asp:Label ID="lblattorder" runat="server" />
<asp:RadioButtonList ID="lstattorderfield" runat="server" />
<asp:RadioButtonList ID="lstattorderdir" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</form>
</html>
