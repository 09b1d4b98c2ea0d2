<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.MobileConfig" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:PlaceHolder ID="phMobileStyle" runat="server" />
<div class="mobile-colors">
<div><asp:Label ID="lblTheme" runat="server" /> <wf:ColorPicker ID="cpkTheme" runat="server" /></div>
<div><asp:Label ID="lblContrast" runat="server" /> <wf:ColorPicker ID="cpkContrast" runat="server" /></div>
</div>
<div class="mobile-logos">
<asp:FileUpload ID="upLogo" runat="server" />
<asp:Button ID="btAddLogo" runat="server" />
<asp:Repeater ID="rptLogos" runat="server"><ItemTemplate>
<label class="mobile-logo"><input type="radio" name="selected-logo-mobile" value='<%# Eval("value") %>' <%# Eval("checked") %> />
<img src='<%# Eval("path") %>' alt='<%# Eval("name") %>' />
<span class="mobile-logo-name"><%# Eval("name") %></span> <span class="mobile-logo-size"><%# Eval("size") %></span></label>
</ItemTemplate></asp:Repeater>
</div>
