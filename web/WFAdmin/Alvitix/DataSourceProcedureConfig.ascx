<%@ Control Language="C#" AutoEventWireup="false" Inherits="SELVILOR.Alvitix.UI.DataSourceProcedure" %>
<asp:Label ID="lblConnString" runat="server" />
<asp:DropDownList ID="ddlConnString" runat="server" />
<asp:Label ID="lblProcName" runat="server" />
<asp:TextBox ID="txtProcName" runat="server" />
<asp:Button ID="btnLoadProcedure" runat="server" />
