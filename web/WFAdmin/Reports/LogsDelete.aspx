<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.LogsDelete" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lbldatefrom" runat="server" />
<wf:DatePicker ID="datefrom" runat="server" />
<asp:Label ID="lbldateto" runat="server" />
<wf:DatePicker ID="dateto" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
