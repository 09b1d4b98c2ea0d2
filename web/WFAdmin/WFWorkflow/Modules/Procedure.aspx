<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Procedure" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblconnection" runat="server" />
<asp:DropDownList ID="lstconnection" runat="server" />
<asp:Label ID="lblprocname" runat="server" />
<asp:TextBox ID="txtprocname" runat="server" />
<asp:RequiredFieldValidator ID="obrprocname" runat="server" ControlToValidate="txtprocname" />
<asp:Button ID="btnloadproc" runat="server" />
<asp:PlaceHolder ID="procConfig" runat="server" Visible="false">
<asp:Button ID="btnAddParam" runat="server" CausesValidation="false" />
<table><tr><th><asp:Label ID="lblparam" runat="server" /></th><th><asp:Label ID="lblParamType" runat="server" /></th><th><asp:Label ID="lblrun" runat="server" /></th><th><asp:Label ID="lbltst" runat="server" /></th><th></th></tr>
<asp:Repeater ID="repParams" runat="server">
<ItemTemplate><tr><td><asp:HiddenField ID="hidIdentifier" runat="server" /><asp:Label ID="lblparname" runat="server" /><asp:TextBox ID="txtParamName" runat="server" /></td><td><asp:Label ID="lblpartype" runat="server" /></td><td><wfs:LorvavexContextList ID="ddlParValue" runat="server" /></td><td><asp:TextBox ID="txtpartstvalue" runat="server" /></td><td><asp:Button ID="btnDelParam" runat="server" Text="X" CausesValidation="false" /></td></tr></ItemTemplate>
</asp:Repeater>
</table>
</asp:PlaceHolder>
<asp:Button ID="btntestproc" runat="server" Visible="false" />
<asp:PlaceHolder ID="phResult" runat="server" Visible="false">
<asp:Literal ID="litResult" runat="server" />
<asp:CheckBox ID="chkAllowEmpty" runat="server" />
<asp:CheckBox ID="chkaddXML" runat="server" />
<asp:Literal ID="litAttAlias" runat="server" />
<asp:TextBox ID="txtAttachmentAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlalias" runat="server" ControlToValidate="txtAttachmentAlias" ValidationExpression="[A-Za-z_][A-Za-z0-9_.\-]*" />
<asp:Button ID="btnDownload" runat="server" CausesValidation="false" />
</asp:PlaceHolder>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
