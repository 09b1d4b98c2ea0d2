<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.AccessControl" MasterPageFile="EditorModal.Master" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</asp:Content>
