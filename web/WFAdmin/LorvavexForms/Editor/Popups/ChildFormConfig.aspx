<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ChildFormConfig" MasterPageFile="EditorModal.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblFormSel" runat="server" />
<asp:DropDownList ID="ddlChildForm" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phSelDIVs" runat="server">
<asp:Label ID="lblseldivs" runat="server" />
<asp:CheckBoxList ID="chkDIVs" runat="server" AutoPostBack="true" />
</asp:PlaceHolder>
<asp:Label ID="lblFields" runat="server" />
<asp:DropDownList ID="ddlfields" runat="server" />
<asp:Button ID="btnAddField" runat="server" />
<asp:Button ID="btnAddAll" runat="server" />
<asp:Literal ID="msg" runat="server" />
<telerik:RadGrid ID="grdFields" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="Name"><ItemTemplate><asp:Label ID="lblAlias" runat="server" /><asp:HiddenField ID="hidRequired" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Title"><ItemTemplate><asp:TextBox ID="txtTitle" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Counter"><ItemTemplate><asp:CheckBox ID="chkCounter" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="ShowSum"><ItemTemplate><asp:CheckBox ID="chkSum" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="SortOrder"><ItemTemplate><asp:TextBox ID="txtOrder" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="Tooltip"><ItemTemplate><asp:TextBox ID="txtTooltip" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridTemplateColumn UniqueName="DEL"><ItemTemplate><asp:ImageButton ID="btnDel" runat="server" AlternateText="x" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:Button ID="btnSave" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</asp:Content>
