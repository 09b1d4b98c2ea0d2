<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.ExcelImporter1" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title>
<script type="text/javascript">
// A new workbook replaces the one the step holds: asked only when there is one.
function confirmReplaceFile(message) {
    var link = document.getElementById('lnkFileExcel');
    return !link || !link.getAttribute('href') || confirm(message);
}
</script></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:HiddenField ID="hidField" runat="server" />
<asp:HiddenField ID="hidPageColumns" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator ID="reqName" runat="server" ControlToValidate="txtName" />
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
<asp:RequiredFieldValidator ID="reqAlias" runat="server" ControlToValidate="txtAlias" />
<asp:Label ID="lblFileExcel" runat="server" />
<asp:FileUpload ID="uplFileExcel" runat="server" />
<asp:Button ID="btnFileExcel" runat="server" CausesValidation="false" />
<asp:LinkButton ID="btnRemoveFileExcel" runat="server" OnClick="btnRemoveFileExcel_Click" Text="X" Visible="false" CausesValidation="false" />
<asp:HyperLink ID="lnkFileExcel" runat="server" />
<asp:Label ID="lblPageIndex" runat="server" />
<asp:TextBox ID="txtPageIndex" runat="server" />
<asp:Label ID="lblPageIndexMsg" runat="server" />
<asp:Label ID="lblColumnIndex" runat="server" />
<asp:TextBox ID="txtColumnIndex" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:CheckBox ID="chkUseFirstRowColumnNames" runat="server" />
<asp:Button ID="btnUpdateColumns" runat="server" CausesValidation="false" />
<asp:Label ID="lbltexto" runat="server" />
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Literal ID="lblColumnConfig" runat="server" />
<asp:Repeater ID="lstColumns" runat="server">
<ItemTemplate><div><asp:Label ID="lblColumnIndex" runat="server" /> <asp:TextBox ID="txtColumnName" runat="server" /> <asp:DropDownList ID="ddlColumnType" runat="server"><asp:ListItem Value="System.String">Text</asp:ListItem><asp:ListItem Value="System.Int32">Integer</asp:ListItem><asp:ListItem Value="System.Decimal">Decimal</asp:ListItem><asp:ListItem Value="System.DateTime">Date</asp:ListItem></asp:DropDownList></div></ItemTemplate>
</asp:Repeater>
<asp:Button ID="btnOK" runat="server" Text="OK" />
<input type="button" id="btnCancel" runat="server" />
</form></body></html>
