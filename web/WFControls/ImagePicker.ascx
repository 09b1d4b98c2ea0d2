<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.ImagePicker" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:DropDownList ID="lstImages" runat="server" />
<wf:ImageUpload ID="ImageUploader" runat="server" />
<asp:RegularExpressionValidator ID="vlimage" runat="server" ControlToValidate="ImageUploader" ValidationExpression=".*\.([Gg][Ii][Ff]|[Jj][Pp][Gg]|[Pp][Nn][Gg])" />
