<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.FormTestConfig" %>
<asp:UpdatePanel ID="pnlConfig" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Label ID="lblTestConfig" runat="server" />
<asp:Label ID="lblForm" runat="server" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phdetails" runat="server" Visible="false">
<asp:Label ID="lblversion" runat="server" />
<asp:DropDownList ID="ddlVersions" runat="server" AutoPostBack="true" />
<asp:Label ID="lblLoadParams" runat="server" />
<asp:CheckBox ID="chkTestMode" runat="server" />
<asp:CheckBox ID="chkPartialSave" runat="server" />
<asp:CheckBox ID="chkFormEnabled" runat="server" />
<asp:CheckBox ID="chkEnableCancel" runat="server" />
<asp:CheckBox ID="chkFormGrid" runat="server" />
<asp:Label ID="lblItemId" runat="server" />
<asp:TextBox ID="txtItemId" runat="server" />
<asp:Label ID="lblParentGUID" runat="server" />
<asp:TextBox ID="txtParentGUID" runat="server" />
<asp:Label ID="lblHideSections" runat="server" />
<asp:CheckBoxList ID="chkHideSections" runat="server" />
<asp:Label ID="lblDisableSections" runat="server" />
<asp:CheckBoxList ID="chkDisableSections" runat="server" />
</asp:PlaceHolder>
<asp:Button ID="btnExport" runat="server" />
<asp:Button ID="btnLoadForm" runat="server" />
