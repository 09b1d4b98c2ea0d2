<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.WFWorkflow.Modules.UI.UserCodePythonConfig" %>
<%@ Register Src="~/WFAdmin/WFWorkflow/Modules/UserCodeParameters.ascx" TagPrefix="uc" TagName="UserCodeParameters" %>
<%@ Register TagPrefix="wfs" Namespace="DrataVia.WFWorkflow.Services.UI" Assembly="DrataVia.WFWorkflow.Services" %>
<html><head runat="server"><script type="text/javascript" src="../../../WFResources/Themes/js/wf-admin.js"></script><title></title></head><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="lblModuleName" runat="server" />
<asp:LinkButton ID="test" runat="server" />
<asp:Button ID="save" runat="server" OnClick="save_Click" />
<div id="funcHeader" runat="server"></div>
<asp:Literal ID="funcHeaderStart" runat="server" />
<uc:UserCodeParameters ID="codeParameters" runat="server" />
<asp:Literal ID="funcHeaderEnd" runat="server" />
<asp:DropDownList ID="ddlSource" runat="server" />
<asp:TextBox ID="txtOutput" runat="server" TextMode="MultiLine" />
<asp:UpdatePanel ID="updSpurce" runat="server" />
<asp:FileUpload ID="fupSource" runat="server" />
<asp:Button ID="btnUpload" runat="server" />
<asp:Literal ID="lblTabConfig" runat="server" />
<asp:Literal ID="lblTabParams" runat="server" />
<asp:Literal ID="lblHeaderConfig" runat="server" />
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:PlaceHolder ID="phReturnConfig" runat="server">
<asp:Label ID="lblReturnType" runat="server" />
<asp:DropDownList ID="ddlReturnType" runat="server"><asp:ListItem Value="None">None</asp:ListItem><asp:ListItem Value="Text">Text</asp:ListItem><asp:ListItem Value="TextArray">Text list</asp:ListItem><asp:ListItem Value="Xml">XML</asp:ListItem><asp:ListItem Value="XmlArray">XML list</asp:ListItem><asp:ListItem Value="Json">JSON</asp:ListItem></asp:DropDownList>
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
