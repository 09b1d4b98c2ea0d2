<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.AlvitixMobileImport" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head runat="server"><script type="text/javascript" src="/WFResources/Themes/js/wf-admin.js"></script></head>
<body>
<form id="form1" runat="server">
<asp:Panel ID="pnlStart" runat="server">
<asp:Label ID="lblupload" runat="server" />
<telerik:RadAsyncUpload ID="fuarquivo" runat="server" />
<asp:Button ID="btnUploadOk" runat="server" />
<input type="button" id="btnUploadcancel" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlConfirm" runat="server">
<asp:Label ID="lblform" runat="server" AssociatedControlID="lstForms" />
<asp:DropDownList ID="lstForms" runat="server" />
<asp:Label ID="lbltitle" runat="server" AssociatedControlID="txtTitle" />
<asp:TextBox ID="txtTitle" runat="server" />
<asp:Label ID="lbltablename" runat="server" AssociatedControlID="txtTableName" />
<asp:TextBox ID="txtTableName" runat="server" />
<asp:Button ID="btnImportOk" runat="server" />
<input type="button" id="btnImportCancel" runat="server" />
</asp:Panel>
</form>
</body>
</html>
