<%@ Control Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ZFFormChild" %>
<%@ Register TagPrefix="lfe" Namespace="Lorvavex.Forms.Engine.ServerControls" Assembly="Lorvavex.Forms.Engine" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Panel ID="pnlcontrol" runat="server" />
<asp:TextBox ID="hidItemsCount" runat="server" />
<asp:LinkButton ID="lnkUpdate" runat="server" />
<lfe:FormDataController ID="fdlCRUD" runat="server" />
<asp:PlaceHolder ID="phtitle" runat="server" />
<asp:Literal ID="litTitle" runat="server" />
<asp:Panel ID="pnlAdd" runat="server" />
<asp:Button ID="btnInsert" runat="server" />
<asp:Panel ID="pnlFormEdit" runat="server" />
<lfe:FormLoader ID="flFormEdit" runat="server" />
<telerik:RadGrid ID="grdChildren" runat="server"><MasterTableView><Columns><telerik:GridBoundColumn UniqueName="EDITITEM" DataField="EDITITEM" /><telerik:GridBoundColumn UniqueName="DELITEM" DataField="DELITEM" /><telerik:GridBoundColumn UniqueName="ITEMID" DataField="ITEMID" /><telerik:GridBoundColumn UniqueName="VIEWITEM" DataField="VIEWITEM" /><telerik:GridTemplateColumn UniqueName="TPL"><ItemTemplate><asp:ImageButton ID="btnEdit" runat="server" /><asp:Literal ID="litView" runat="server" /><asp:ImageButton ID="btnDelete" runat="server" /></ItemTemplate></telerik:GridTemplateColumn></Columns></MasterTableView></telerik:RadGrid>
