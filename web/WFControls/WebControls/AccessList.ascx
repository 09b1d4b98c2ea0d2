<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WebControls.AccessList" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<wf:AccessList ID="myAccessList" runat="server" />
