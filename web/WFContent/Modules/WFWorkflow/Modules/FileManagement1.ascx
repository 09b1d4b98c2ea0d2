<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.FileManagement1" %>
<asp:PlaceHolder ID="phmessage" runat="server" />
<asp:DataGrid ID="grdAnexos" runat="server" />
<asp:Button ID="btnok" runat="server" />
