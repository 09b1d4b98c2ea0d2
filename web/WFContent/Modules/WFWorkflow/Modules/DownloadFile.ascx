<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.DownloadFile1" %>
<asp:LinkButton ID="btncontinue" runat="server" />
