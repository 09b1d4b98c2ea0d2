<%@ Page Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.AlvitixMobileEdit" %>
<%@ Register Src="AlvitixSettings.ascx" TagPrefix="uc" TagName="AlvitixSettings" %>
<%@ Register Src="fieldsEditor.ascx" TagPrefix="uc" TagName="fieldsEditor" %>
<%@ Register Src="AlvitixData.ascx" TagPrefix="uc" TagName="AlvitixData" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:ScriptManager runat="server" />
<asp:LinkButton ID="lnkSettings" runat="server" CausesValidation="false" />
<asp:LinkButton ID="lnkFields" runat="server" CausesValidation="false" />
<asp:LinkButton ID="lnkData" runat="server" CausesValidation="false" />
<asp:HiddenField ID="hidFieldId" runat="server" />
<asp:MultiView ID="mvEditor" runat="server">
<asp:View ID="vwSettings" runat="server"><uc:AlvitixSettings ID="settings" runat="server" /></asp:View>
<asp:View ID="vwFields" runat="server"><asp:DropDownList ID="ddlControls" runat="server" /><asp:Button ID="btnAddControl" runat="server" CausesValidation="false" /><uc:fieldsEditor ID="fields" runat="server" /></asp:View>
<asp:View ID="vwData" runat="server"><uc:AlvitixData ID="data" runat="server" /></asp:View>
</asp:MultiView>
<wf:WindowManager ID="EditWindow" runat="server" />
<telerik:RadWindow ID="EditDialog" runat="server" />
</form>
</body>
</html>
