<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.FilePicker" %>
<asp:DropDownList ID="lstfiles" runat="server" />
<asp:FileUpload ID="fileuploader" runat="server" />
