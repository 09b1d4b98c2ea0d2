<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.ControlDataSources" MasterPageFile="EditorModal.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblDataSourceName" runat="server" />
<asp:DropDownList ID="ddlDataSources" runat="server" AutoPostBack="true" />
<asp:Label ID="lblTextField" runat="server" />
<asp:DropDownList ID="ddlTextField" runat="server" />
<asp:CheckBox ID="chkDistinctText" runat="server" />
<asp:Label ID="lblValueField" runat="server" />
<asp:DropDownList ID="ddlValueField" runat="server" />
<asp:CheckBox ID="chkDistinctValue" runat="server" />
<asp:Label ID="lblError" runat="server" />
<asp:Button ID="btnOk" runat="server" />
<asp:Button ID="btnCancel" runat="server" />
</asp:Content>
