<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.MobileConfig" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:PlaceHolder ID="phMobileStyle" runat="server" />
<asp:Label ID="lblTheme" runat="server" />
<wf:ColorPicker ID="cpkTheme" runat="server" />
<asp:Label ID="lblContrast" runat="server" />
<wf:ColorPicker ID="cpkContrast" runat="server" />
<asp:FileUpload ID="upLogo" runat="server" />
<asp:Button ID="btAddLogo" runat="server" />
<asp:Repeater ID="rptLogos" runat="server" />
