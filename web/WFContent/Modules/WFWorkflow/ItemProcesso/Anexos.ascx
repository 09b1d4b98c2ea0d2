<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.Anexos1" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Panel ID="pnlAnexos" runat="server" />
<asp:LinkButton ID="lnkArquivos" runat="server" />
<asp:Button ID="btnDownload" runat="server" />
<telerik:RadGrid ID="grdanexos" runat="server" />
<asp:Panel ID="pnlFileUpload" runat="server" />
<asp:Label ID="lbldescricao" runat="server" />
<asp:TextBox ID="txtdescricao" runat="server" />
<asp:Label ID="lblarquivo" runat="server" />
<asp:FileUpload ID="uplArquivo" runat="server" />
<asp:Label ID="lblacesso" runat="server" />
<wf:AccessList ID="listaacesso" runat="server" />
<asp:Button ID="btnok" runat="server" />
<asp:Button ID="btncancel" runat="server" />
