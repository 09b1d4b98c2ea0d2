<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.fieldsEditor" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<telerik:RadGrid ID="grdFields" runat="server"><MasterTableView><Columns>
<telerik:GridTemplateColumn UniqueName="IMAGE"><ItemTemplate><asp:Image ID="imgTipo" runat="server" /><asp:HiddenField ID="fieldId" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="FIELDTYPE" DataField="ControlClass" />
<telerik:GridBoundColumn UniqueName="TITLE" DataField="Title" />
<telerik:GridTemplateColumn UniqueName="COLUMNNAME"><ItemTemplate><asp:Label ID="lblColumnName" runat="server" /></ItemTemplate></telerik:GridTemplateColumn>
<telerik:GridBoundColumn UniqueName="GROUPNAME" DataField="GroupName" />
<telerik:GridTemplateColumn UniqueName="DELETE"><ItemTemplate><asp:Button ID="btnDel" runat="server" CausesValidation="false" /></ItemTemplate></telerik:GridTemplateColumn>
</Columns></MasterTableView></telerik:RadGrid>
<asp:LinkButton ID="lnkRefreshGrid" runat="server" CausesValidation="false" />
