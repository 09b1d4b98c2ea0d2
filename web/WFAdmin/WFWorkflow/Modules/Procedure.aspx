<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.Procedure" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblnome" runat="server" />
<asp:TextBox ID="txtnome" runat="server" />
<asp:RequiredFieldValidator ID="obrnome" runat="server" ControlToValidate="txtnome" />
<asp:Label ID="lblconnection" runat="server" />
<asp:DropDownList ID="lstconnection" runat="server" />
<asp:Label ID="lblprocname" runat="server" />
<asp:TextBox ID="txtprocname" runat="server" />
<asp:RequiredFieldValidator ID="obrprocname" runat="server" ControlToValidate="txtprocname" />
<asp:Button ID="btnloadproc" runat="server" />
<asp:PlaceHolder ID="procConfig" runat="server" />
<asp:Button ID="btnAddParam" runat="server" />
<asp:Label ID="lblparam" runat="server" />
<asp:Label ID="lblParamType" runat="server" />
<asp:Label ID="lblrun" runat="server" />
<asp:Label ID="lbltst" runat="server" />
<asp:Repeater ID="repParams" runat="server" />
<asp:Button ID="btntestproc" runat="server" />
<asp:PlaceHolder ID="phResult" runat="server" />
<asp:Literal ID="litResult" runat="server" />
<asp:CheckBox ID="chkAllowEmpty" runat="server" />
<asp:CheckBox ID="chkaddXML" runat="server" />
<asp:Literal ID="litAttAlias" runat="server" />
<asp:TextBox ID="txtAttachmentAlias" runat="server" />
<asp:RegularExpressionValidator ID="vlalias" runat="server" ControlToValidate="txtAttachmentAlias" />
<asp:Button ID="btnDownload" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
