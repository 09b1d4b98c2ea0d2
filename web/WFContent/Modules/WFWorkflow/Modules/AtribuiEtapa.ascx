<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.UI.AtribuiEtapa" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Label ID="lblattrib" runat="server" />
<asp:DropDownList ID="lstuser" runat="server" />
<wf:UserPicker ID="userPkr" runat="server" />
<asp:Button ID="btnok" runat="server" />
