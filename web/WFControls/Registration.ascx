<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Registration" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:PlaceHolder ID="phPhoto" runat="server" />
<asp:Label ID="lblimage1" runat="server" />
<asp:Image ID="imgPhoto" runat="server" />
<wf:ImageUpload ID="imgImage1" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtname" runat="server" />
<asp:RequiredFieldValidator ID="reqname" runat="server" ControlToValidate="txtname" ValidationGroup="registration" />
<asp:Label ID="lblemail" runat="server" />
<asp:TextBox ID="txtemail" runat="server" />
<asp:RequiredFieldValidator ID="reqemail" runat="server" ControlToValidate="txtemail" ValidationGroup="registration" />
<asp:RegularExpressionValidator ID="vlemail" runat="server" ControlToValidate="txtemail" ValidationGroup="registration" ValidationExpression="[^@\s]+@[^@\s]+" />
<asp:PlaceHolder ID="phcompany" runat="server" />
<asp:Label ID="lblcompany" runat="server" />
<asp:TextBox ID="txtcompany" runat="server" />
<asp:PlaceHolder ID="pharea" runat="server" />
<asp:Label ID="lblarea" runat="server" />
<asp:TextBox ID="txtarea" runat="server" />
<asp:PlaceHolder ID="phlogin" runat="server" />
<asp:Label ID="lbllogin" runat="server" />
<asp:TextBox ID="txtlogin" runat="server" />
<asp:RequiredFieldValidator ID="reqlogin" runat="server" ControlToValidate="txtlogin" ValidationGroup="registration" />
<asp:PlaceHolder ID="phPassword" runat="server" />
<asp:Label ID="lblcurrent" runat="server" />
<asp:TextBox ID="txtcurr" runat="server" />
<asp:Label ID="lblpwd" runat="server" />
<asp:TextBox ID="txtpwd" runat="server" />
<asp:CompareValidator ID="vlpwdconf2" runat="server" ControlToValidate="txtpwd" ControlToCompare="txtpwdconf" ValidationGroup="registration" />
<asp:Label ID="lblpwdconf" runat="server" />
<asp:TextBox ID="txtpwdconf" runat="server" />
<asp:CompareValidator ID="vlpwdconf" runat="server" ControlToValidate="txtpwdconf" ControlToCompare="txtpwd" ValidationGroup="registration" />
<asp:PlaceHolder ID="phbdate" runat="server" />
<asp:Label ID="lblbirthdate" runat="server" />
<wf:DatePicker ID="txtbirthdate" runat="server" />
<asp:PlaceHolder ID="phlocation" runat="server" />
<asp:Label ID="lbllocation" runat="server" />
<asp:DropDownList ID="lstlocation" runat="server" />
<asp:PlaceHolder ID="phimage2" runat="server" />
<asp:Label ID="lblimage2" runat="server" />
<wf:ImageUpload ID="imgimage2" runat="server" />
<asp:HyperLink ID="lnkimage2" runat="server" />
<asp:PlaceHolder ID="phphonehome" runat="server" />
<asp:Label ID="lblphonehome" runat="server" />
<asp:TextBox ID="txtphonehome" runat="server" />
<asp:PlaceHolder ID="phphonewk" runat="server" />
<asp:Label ID="lblphonewk" runat="server" />
<asp:TextBox ID="txtphonewk" runat="server" />
<asp:PlaceHolder ID="phphonemobile" runat="server" />
<asp:Label ID="lblphonemobile" runat="server" />
<asp:TextBox ID="txtphonemobile" runat="server" />
<asp:PlaceHolder ID="phlext" runat="server" />
<asp:Label ID="lblext" runat="server" />
<asp:TextBox ID="txtext" runat="server" />
<asp:PlaceHolder ID="phcontact" runat="server" />
<asp:Label ID="lblcontact" runat="server" />
<asp:TextBox ID="txtcontact" runat="server" />
<asp:PlaceHolder ID="phaddress" runat="server" />
<asp:Label ID="lbladdress" runat="server" />
<asp:TextBox ID="txtaddress" runat="server" />
<asp:PlaceHolder ID="phneighbour" runat="server" />
<asp:Label ID="lblneighbour" runat="server" />
<asp:TextBox ID="txtneighbour" runat="server" />
<asp:PlaceHolder ID="phcity" runat="server" />
<asp:Label ID="lblcity" runat="server" />
<asp:TextBox ID="txtcity" runat="server" />
<asp:PlaceHolder ID="phstate" runat="server" />
<asp:Label ID="lblstate" runat="server" />
<asp:TextBox ID="txtstate" runat="server" />
<asp:PlaceHolder ID="phzip" runat="server" />
<asp:Label ID="lblzip" runat="server" />
<asp:TextBox ID="txtzip" runat="server" />
<asp:PlaceHolder ID="phcpf" runat="server" />
<asp:Label ID="lblcpf" runat="server" />
<asp:TextBox ID="txtcpf" runat="server" />
<asp:PlaceHolder ID="phcnpj" runat="server" />
<asp:Label ID="lblcnpj" runat="server" />
<asp:TextBox ID="txtcnpj" runat="server" />
<asp:Button ID="btnok" runat="server" ValidationGroup="registration" />
