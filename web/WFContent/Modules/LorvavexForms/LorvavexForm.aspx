<%@ Page Language="C#" AutoEventWireup="false" Inherits="Lorvavex.Forms.UI.LorvavexFormConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lblFormSel" runat="server" AssociatedControlID="ddlForms" />
<asp:DropDownList ID="ddlForms" runat="server" AutoPostBack="true" />
<asp:PlaceHolder ID="phSelDIVs" runat="server" Visible="false">
<asp:Label ID="lblseldivs" runat="server" />
<asp:CheckBoxList ID="chkDIVs" runat="server" />
</asp:PlaceHolder>
<asp:GridView ID="grdActions" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundField DataField="Order" />
<asp:BoundField DataField="Title" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkEdit" runat="server" CommandName="EditAction" CommandArgument='<%# Eval("Identifier") %>' Text="Edit" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteAction" CommandArgument='<%# Eval("Identifier") %>' Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:DropDownList ID="ddlActions" runat="server" />
<asp:Button ID="btnAddAction" runat="server" />
<asp:Panel ID="pnlAction" runat="server" Visible="false">
<asp:PlaceHolder ID="phAction" runat="server" />
<asp:Button ID="btnSaveAction" runat="server" />
<asp:Button ID="btnCancelAction" runat="server" />
</asp:Panel>
<asp:Button ID="btnok" runat="server" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</asp:Content>
