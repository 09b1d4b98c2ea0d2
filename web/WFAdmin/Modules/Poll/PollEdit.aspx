<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.PollEdit" MasterPageFile="~/WFAdmin/ModalAdminPage.master" %>
<%@ Register Src="~/WFControls/ImagePicker.ascx" TagPrefix="uc" TagName="ImagePicker" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<asp:Label ID="lblquestion" runat="server" />
<asp:TextBox ID="txtquestion" runat="server" MaxLength="200" />
<asp:RequiredFieldValidator ID="reqquestion" runat="server" ControlToValidate="txtquestion" ValidationGroup="Poll" />
<asp:Label ID="lblmessage" runat="server" />
<asp:TextBox ID="txtmessage" runat="server" MaxLength="200" />
<asp:Label ID="lblimage" runat="server" />
<uc:ImagePicker ID="imgpoll" runat="server" />
<asp:Label ID="lblalttext" runat="server" Text="Alternate text" />
<asp:TextBox ID="txtalttext" runat="server" MaxLength="50" />
<asp:Label ID="lblgraphtype" runat="server" />
<asp:DropDownList ID="ddlgraphtype" runat="server" />
<asp:CheckBox ID="chkunique" runat="server" Text="One vote per user" />
<asp:Label ID="lblcolumns" runat="server" Text="Answer columns" />
<asp:TextBox ID="txtcolumns" runat="server" />
<asp:CompareValidator ID="valcolumns" runat="server" ControlToValidate="txtcolumns" Operator="DataTypeCheck" Type="Integer" ValidationGroup="Poll" />
<asp:CheckBox ID="chkpublished" runat="server" />
<asp:Label ID="lblgraphwidth" runat="server" />
<asp:TextBox ID="txtgraphwidth" runat="server" />
<asp:CompareValidator ID="valgraphwidth" runat="server" ControlToValidate="txtgraphwidth" Operator="DataTypeCheck" Type="Integer" ValidationGroup="Poll" />
<asp:Label ID="lblgraphheight" runat="server" />
<asp:TextBox ID="txtgraphheight" runat="server" />
<asp:CompareValidator ID="valgraphheight" runat="server" ControlToValidate="txtgraphheight" Operator="DataTypeCheck" Type="Integer" ValidationGroup="Poll" />
<asp:GridView ID="grdanswers" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundField DataField="Answer" />
<asp:BoundField DataField="Votes" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkdeleteanswer" runat="server" CommandName="DeleteAnswer" CommandArgument='<%# Eval("Id") %>' Text="X" CausesValidation="false" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:Label ID="lblanswer" runat="server" />
<asp:TextBox ID="txtanswer" runat="server" MaxLength="200" />
<asp:RequiredFieldValidator ID="reqanswer" runat="server" ControlToValidate="txtanswer" ValidationGroup="Answer" />
<asp:Label ID="lblanswermessage" runat="server" />
<asp:TextBox ID="txtanswermessage" runat="server" MaxLength="200" />
<asp:Label ID="lblanswerimage" runat="server" />
<uc:ImagePicker ID="imganswer" runat="server" />
<asp:Label ID="lblansweralt" runat="server" Text="Alternate text" />
<asp:TextBox ID="txtansweralt" runat="server" MaxLength="50" />
<asp:Button ID="btnaddanswer" runat="server" CausesValidation="false" />
<asp:Button ID="btnok" runat="server" ValidationGroup="Poll" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
