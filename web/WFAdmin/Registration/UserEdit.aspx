<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.UI.UserEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register Src="~/WFControls/WFAccessList.ascx" TagPrefix="uc" TagName="WFAccessList" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<telerik:RadTabStrip ID="tabusers" runat="server"><Tabs><telerik:RadTab ID="tbcadastro" runat="server" /><telerik:RadTab ID="tbmember" runat="server" /><telerik:RadTab ID="tbprofile" runat="server" /></Tabs></telerik:RadTabStrip>
<telerik:RadMultiPage ID="userpages" runat="server"><telerik:RadPageView ID="userinfo" runat="server" /><telerik:RadPageView ID="usermembership" runat="server" /><telerik:RadPageView ID="userprofile" runat="server" /></telerik:RadMultiPage>
<asp:Label ID="lblportaltitle" runat="server" />
<asp:Label ID="lblportal" runat="server" />
<asp:Label ID="lblimage1" runat="server" />
<asp:Image ID="imgPhoto" runat="server" />
<wf:ImageUpload ID="ImageUpload1" runat="server" />
<asp:ImageButton ID="btnRemoveImage1" runat="server" />
<asp:Label ID="lblname" runat="server" />
<asp:TextBox ID="txtname" runat="server" />
<asp:RequiredFieldValidator ID="reqname" runat="server" ControlToValidate="txtname" />
<asp:Label ID="lblemail" runat="server" />
<asp:TextBox ID="txtemail" runat="server" />
<asp:RequiredFieldValidator ID="reqemail" runat="server" ControlToValidate="txtemail" />
<asp:RegularExpressionValidator ID="vlemail" runat="server" ControlToValidate="txtemail" ValidationExpression="[^@\s]+@[^@\s]+" />
<asp:Label ID="lbllogin" runat="server" />
<asp:TextBox ID="txtlogin" runat="server" />
<asp:RegularExpressionValidator ID="vlLogin" runat="server" ControlToValidate="txtlogin" ValidationExpression="[A-Za-z0-9._@-]+" />
<asp:Label ID="lblwinlogon" runat="server" />
<asp:TextBox ID="txtwinlogon" runat="server" />
<asp:RegularExpressionValidator ID="vlwinlogon" runat="server" ControlToValidate="txtwinlogon" ValidationExpression="([A-Za-z0-9._-]+\\)?[A-Za-z0-9._@-]+" />
<asp:UpdatePanel ID="pnlPassword" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:CheckBox ID="chkPWD" runat="server" />
<asp:PlaceHolder ID="phPWD" runat="server" />
<asp:Label ID="lblpwd" runat="server" />
<asp:TextBox ID="txtpwd" runat="server" />
<asp:CompareValidator ID="vlpwdconf2" runat="server" ControlToValidate="txtpwd" ControlToCompare="txtpwdconf" />
<asp:Label ID="lblpwdconf" runat="server" />
<asp:TextBox ID="txtpwdconf" runat="server" />
<asp:CompareValidator ID="vlpwdconf" runat="server" ControlToValidate="txtpwdconf" ControlToCompare="txtpwd" />
<asp:Label ID="lblbirthdate" runat="server" />
<wf:DatePicker ID="txtbirthdate" runat="server" />
<asp:Label ID="lblcompany" runat="server" />
<asp:TextBox ID="txtcompany" runat="server" />
<asp:Label ID="lbllocation" runat="server" />
<asp:DropDownList ID="lstlocation" runat="server" />
<div id="image2area" runat="server"></div>
<asp:Label ID="lblimage2" runat="server" />
<asp:HyperLink ID="lnkimage2" runat="server" />
<wf:ImageUpload ID="ImageUpload2" runat="server" />
<asp:ImageButton ID="btnRemoveImage2" runat="server" />
<asp:Label ID="lblaccess" runat="server" />
<uc:WFAccessList ID="useraccess" runat="server" />
<asp:CheckBox ID="chkapproved" runat="server" />
<asp:CheckBox ID="chklocked" runat="server" />
<asp:CheckBox ID="chkonline" runat="server" />
<asp:Label ID="lblcreatedtit" runat="server" />
<asp:Label ID="lblcreated" runat="server" />
<asp:Label ID="lbllastlogintit" runat="server" />
<asp:Label ID="lbllastlogin" runat="server" />
<asp:Label ID="lbllastactivitytit" runat="server" />
<asp:Label ID="lbllastactivity" runat="server" />
<asp:Label ID="lbllastlockedouttit" runat="server" />
<asp:Label ID="lbllastlockedout" runat="server" />
<asp:Label ID="lbllastpwdchangetit" runat="server" />
<asp:Label ID="lbllastpwdchange" runat="server" />
<asp:Button ID="btnunlock" runat="server" />
<asp:Button ID="btnapprove" runat="server" />
<div id="k" runat="server"></div>
<asp:PlaceHolder ID="phprofile" runat="server" />
<asp:Button ID="btnok" runat="server" />
</asp:Content>
