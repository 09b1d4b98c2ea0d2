<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.EmailEdit" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<asp:Label ID="lbldestinatarios" runat="server" />
<asp:TextBox ID="txtemail" runat="server" />
<asp:LinkButton ID="btnAdd" runat="server" />
<wf:SelectList ID="selDestinatarios" runat="server" />
<asp:Label ID="lblDestinatariosCopy" runat="server" />
<div id="tblSendCopy" runat="server"></div>
<asp:TextBox ID="txtEmailCopy" runat="server" />
<asp:LinkButton ID="btnAddCopy" runat="server" />
<wf:SelectList ID="selDestCopy" runat="server" />
<asp:Label ID="lblDestinatariosHiddenCopy" runat="server" />
<div id="tblSendHiddenCopy" runat="server"></div>
<asp:TextBox ID="txtEmailHiddenCopy" runat="server" />
<asp:LinkButton ID="btnAddHidden" runat="server" />
<wf:SelectList ID="selHidCopy" runat="server" />
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txttitulo" runat="server" />
<asp:Label ID="lbltexto" runat="server" />
<asp:CheckBox ID="chkUsePlainText" runat="server" />
<asp:TextBox ID="txtPlainText" runat="server" />
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
