<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.UI.Formularios" %>
<%@ Register Src="~/WFControls/WFPagePicker.ascx" TagPrefix="uc" TagName="WFPagePicker" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager runat="server" />
<asp:Literal ID="lnkadd" runat="server" />
<asp:Literal ID="lnkconfig" runat="server" />
<asp:Literal ID="lnktest" runat="server" />
<asp:Literal ID="lnkdelete" runat="server" />
<asp:Literal ID="lnkrefresh" runat="server" />
<asp:LinkButton ID="lnkexport" runat="server" />
<asp:Literal ID="lnkdownload" runat="server" />
<asp:Literal ID="lnkupload" runat="server" />
<uc:WFPagePicker ID="portalpicker" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Button ID="btnbuscar" runat="server" />
<asp:UpdatePanel ID="updateform" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<telerik:RadGrid ID="grdFormulario" runat="server" />
<asp:HiddenField ID="PostBackHidden" runat="server" />
<asp:HiddenField ID="SelectedAreaId" runat="server" />
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="ExportDialog" runat="server" />
<telerik:RadWindow ID="ImportDialog" runat="server" />
</form>
</body>
</html>
