<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.DSConfiguration" MasterPageFile="EditorModal.Master" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:PlaceHolder ID="phCSS" runat="server" />
<asp:Repeater ID="rptDSTypes" runat="server"><HeaderTemplate><asp:Label ID="lblDSType" runat="server" /></HeaderTemplate><ItemTemplate><asp:Button ID="btnSelect" runat="server" /></ItemTemplate></asp:Repeater>
<asp:PlaceHolder ID="phconfig" runat="server" />
<asp:PlaceHolder ID="phResults" runat="server">
<asp:LinkButton ID="lnkView" runat="server" CausesValidation="false" />
<telerik:RadGrid ID="grdReturnValue" runat="server" Visible="false"><MasterTableView><Columns><telerik:GridBoundColumn UniqueName="ParamName" DataField="Name" /><telerik:GridBoundColumn UniqueName="ValueType" DataField="ValueType" /></Columns></MasterTableView></telerik:RadGrid>
</asp:PlaceHolder>
<asp:Button ID="btnOK" runat="server" />
<asp:Button ID="btnCancel" runat="server" CausesValidation="false" />
</asp:Content>
