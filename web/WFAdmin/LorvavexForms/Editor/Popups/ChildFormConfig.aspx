<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ChildFormConfig" MasterPageFile="EditorModal.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlChildForm" runat="server" />
<asp:PlaceHolder ID="phSelDIVs" runat="server" />
<asp:Label ID="lblseldivs" runat="server" />
<asp:CheckBoxList ID="chkDIVs" runat="server" />
<asp:Label ID="lblFields" runat="server" />
<asp:DropDownList ID="ddlfields" runat="server" />
<asp:Button ID="btnAddField" runat="server" />
<asp:Button ID="btnAddAll" runat="server" />
<asp:Literal ID="msg" runat="server" />
<telerik:RadGrid ID="grdFields" runat="server"><MasterTableView><Columns><telerik:GridBoundColumn UniqueName="Name" DataField="Name" /><telerik:GridBoundColumn UniqueName="Title" DataField="Title" /><telerik:GridBoundColumn UniqueName="Counter" DataField="Counter" /><telerik:GridBoundColumn UniqueName="ShowSum" DataField="ShowSum" /><telerik:GridBoundColumn UniqueName="SortOrder" DataField="SortOrder" /><telerik:GridBoundColumn UniqueName="Tooltip" DataField="Tooltip" /><telerik:GridTemplateColumn UniqueName="TPL"><ItemTemplate><asp:Label ID="lblAlias" runat="server" /><asp:HiddenField ID="hidRequired" runat="server" /><asp:TextBox ID="txtTitle" runat="server" /><asp:CheckBox ID="chkCounter" runat="server" /><asp:CheckBox ID="chkSum" runat="server" /><asp:TextBox ID="txtOrder" runat="server" /><asp:TextBox ID="txtTooltip" runat="server" /><asp:ImageButton ID="btnDel" runat="server" /></ItemTemplate></telerik:GridTemplateColumn></Columns></MasterTableView></telerik:RadGrid>
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</asp:Content>
