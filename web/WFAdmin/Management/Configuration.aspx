<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.Configuration" MasterPageFile="~/WFAdmin/AdmMaster.Master" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Literal ID="litGeneral" runat="server" />
<asp:Label ID="lblsitetitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" />
<asp:Label ID="lblcontainer" runat="server" />
<asp:DropDownList ID="lstcontainer" runat="server" />
<asp:Label ID="lbltemplate" runat="server" />
<asp:DropDownList ID="lsttemplates" runat="server" />
<asp:Label ID="lblbasepath" runat="server" />
<asp:TextBox ID="txtbasepath" runat="server" />
<asp:Label ID="lblcompatibility" runat="server" />
<asp:CheckBox ID="chkcompatibility" runat="server" />
<asp:Label ID="lblemaillogin" runat="server" />
<asp:CheckBox ID="chkemaillogin" runat="server" />
<asp:Label ID="lblpageexport" runat="server" />
<asp:CheckBox ID="chkexport" runat="server" />
<asp:Label ID="lblselfregistering" runat="server" />
<asp:CheckBox ID="chkselfregistering" runat="server" />
<asp:Label ID="lblviewstate" runat="server" />
<asp:RadioButtonList ID="lstviewstate" runat="server" />
<asp:Label ID="lbllogintext" runat="server" />
<asp:TextBox ID="txtlogintext" runat="server" />
<asp:Label ID="lbllanguages" runat="server" />
<asp:TextBox ID="txtlanguages" runat="server" />
<asp:Literal ID="litConfigEnc" runat="server" />
<asp:Literal ID="litConfigEncDesc" runat="server" />
<asp:Button ID="btnencconfig" runat="server" />
<asp:Button ID="btndecconfig" runat="server" />
<asp:Literal ID="litCaches" runat="server" />
<asp:Literal ID="litClearCacheDesc" runat="server" />
<asp:Button ID="btClearCaches" runat="server" />
<asp:Button ID="btnok" runat="server" />
</asp:Content>
