<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.UserCodeConfig" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/UserCodeParameters.ascx" TagPrefix="uc" TagName="UserCodeParameters" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:Label ID="lblModuleName" runat="server" />
<asp:LinkButton ID="compile" runat="server" CausesValidation="false" />
<asp:LinkButton ID="test" runat="server" CausesValidation="false" />
<asp:Button ID="save" runat="server" OnClick="save_Click" />
<div id="funcHeader" runat="server"></div>
<asp:Literal ID="funcHeaderStart" runat="server" />
<uc:UserCodeParameters ID="codeParameters" runat="server" />
<asp:Literal ID="funcHeaderEnd" runat="server" />
<asp:TextBox ID="source" runat="server" TextMode="MultiLine" Rows="20" Columns="100" />
<div id="funcFooter" runat="server"></div>
<asp:Repeater ID="output" runat="server"><HeaderTemplate><asp:Label ID="errCount" runat="server" /><asp:Label ID="warnCount" runat="server" /><asp:Label ID="msgCount" runat="server" /></HeaderTemplate></asp:Repeater>
<asp:Literal ID="status" runat="server" />
<asp:Literal ID="lblTabConfig" runat="server" />
<asp:Literal ID="lblTabParams" runat="server" />
<asp:Literal ID="lblHeaderConfig" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="lblLanguage" runat="server" />
<asp:DropDownList ID="ddlLanguage" runat="server" AutoPostBack="true"><asp:ListItem Value="CSharp">C#</asp:ListItem><asp:ListItem Value="VBNET">VB.NET</asp:ListItem></asp:DropDownList>
<asp:PlaceHolder ID="phReturnConfig" runat="server">
<asp:Label ID="lblReturnType" runat="server" />
<asp:DropDownList ID="ddlReturnType" runat="server" AutoPostBack="true"><asp:ListItem Value="None">None</asp:ListItem><asp:ListItem Value="Text">Text</asp:ListItem><asp:ListItem Value="Xml">XML</asp:ListItem><asp:ListItem Value="TextArray">Text list</asp:ListItem></asp:DropDownList>
<asp:Label ID="lblAlias" runat="server" />
<asp:TextBox ID="txtAlias" runat="server" />
</asp:PlaceHolder>
<asp:Literal ID="lblSelectParamMsg" runat="server" />
<asp:Literal ID="lblHeaderParam" runat="server" />
<asp:TextBox ID="TextBox1" runat="server" />
<asp:DropDownList ID="pType" runat="server" />
<wfs:LorvavexContextList ID="ddlValue" runat="server" />
<asp:TextBox ID="txtTest" runat="server" />
</form></body></html>
