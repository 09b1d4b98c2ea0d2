<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.SelbeRa.WFWorkflow.WFFormChild" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<html><head runat="server"><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:Label ID="lblFormName" runat="server" />
<telerik:RadComboBox ID="ddlFormRad" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phChildForm" runat="server" />
<asp:Label ID="lblChild" runat="server" />
<asp:DropDownList ID="ddlChild" runat="server" />
<asp:PlaceHolder ID="phFormCodAutomatico" runat="server" />
<asp:Label ID="lblFormCodAutomatico" runat="server" />
<asp:TextBox ID="txtFormCodAutomatico" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" />
</form></body></html>
