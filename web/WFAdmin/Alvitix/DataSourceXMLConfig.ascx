<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.DataSourceXML" %>
<asp:Label ID="lblFileName" runat="server" />
<asp:Label ID="lblSelectedFile" runat="server" />
<asp:FileUpload ID="uplXml" runat="server" />
<asp:Button ID="btnLoadXML" runat="server" />
