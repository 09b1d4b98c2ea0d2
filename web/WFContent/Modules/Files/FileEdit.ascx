<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.FileEdit" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Button ID="btAdd" runat="server" />
<asp:Panel ID="pnEdit" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" />
<asp:RequiredFieldValidator ID="reqtitle" runat="server" ControlToValidate="txttitle" ValidationGroup="FileEdit" />
<div id="trdescription" runat="server"></div>
<asp:Label ID="lbldescription" runat="server" />
<wf:TextArea ID="txtdescription" runat="server" />
<asp:Label ID="lblfile" runat="server" />
<asp:DropDownList ID="lstfile" runat="server" />
<asp:FileUpload ID="loadFile" runat="server" />
<div id="trcategory" runat="server"></div>
<asp:Label ID="lblcategory" runat="server" />
<asp:TextBox ID="txtcategory" runat="server" />
<asp:Button ID="btSave" runat="server" ValidationGroup="FileEdit" />
<asp:Button ID="btDelete" runat="server" />
<asp:Button ID="btCancel" runat="server" />
