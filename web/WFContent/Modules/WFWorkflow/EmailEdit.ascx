<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.EmailEdit" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<asp:Label ID="lbldestinatarios" runat="server" />
<asp:TextBox ID="txtemail" runat="server" />
<asp:LinkButton ID="btnAdd" runat="server" Text="Add" />
<wf:SelectList ID="selDestinatarios" runat="server" />
<a href="#" onclick="this.nextSibling.style.display = ''; return false;"><asp:Label ID="lblDestinatariosCopy" runat="server" /></a><div id="tblSendCopy" runat="server" style="display:none">
<asp:TextBox ID="txtEmailCopy" runat="server" />
<asp:LinkButton ID="btnAddCopy" runat="server" Text="Add" />
<wf:SelectList ID="selDestCopy" runat="server" />
</div>
<a href="#" onclick="this.nextSibling.style.display = ''; return false;"><asp:Label ID="lblDestinatariosHiddenCopy" runat="server" /></a><div id="tblSendHiddenCopy" runat="server" style="display:none">
<asp:TextBox ID="txtEmailHiddenCopy" runat="server" />
<asp:LinkButton ID="btnAddHidden" runat="server" Text="Add" />
<wf:SelectList ID="selHidCopy" runat="server" />
</div>
<asp:Label ID="lbltitulo" runat="server" />
<asp:TextBox ID="txttitulo" runat="server" />
<asp:Label ID="lbltexto" runat="server" />
<asp:CheckBox ID="chkUsePlainText" runat="server" AutoPostBack="true" />
<asp:TextBox ID="txtPlainText" runat="server" TextMode="MultiLine" Visible="false" />
<wfs:LorvavexHTMLEditor ID="HTMLContent" runat="server" />
