<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.DividerConfig" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:GridView ID="grdDividers" runat="server" AutoGenerateColumns="false"><Columns>
<asp:BoundField DataField="Name" />
<asp:BoundField DataField="Width" />
<asp:BoundField DataField="Order" />
<asp:CheckBoxField DataField="HasContent" />
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkEdit" runat="server" CommandName="EditDivider" CommandArgument='<%# Eval("Id") %>' CausesValidation="false" Text="Edit" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteDivider" CommandArgument='<%# Eval("Id") %>' CausesValidation="false" Text="Delete" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:Label ID="lblname" runat="server" AssociatedControlID="txtname" />
<asp:TextBox ID="txtname" runat="server" MaxLength="50" />
<asp:Label ID="lblwidth" runat="server" AssociatedControlID="txtwidth" />
<asp:TextBox ID="txtwidth" runat="server" MaxLength="10" />
<asp:RequiredFieldValidator ID="reqwidth" runat="server" ControlToValidate="txtwidth" Text="*" />
<asp:Label ID="lblorder" runat="server" AssociatedControlID="txtorder" />
<asp:TextBox ID="txtorder" runat="server" />
<asp:CompareValidator ID="cmporder" runat="server" ControlToValidate="txtorder" Operator="DataTypeCheck" Type="Integer" Text="*" />
<asp:CheckBox ID="chkhascontent" runat="server" />
<asp:Button ID="btnsave" runat="server" />
<asp:Button ID="btnok" runat="server" CausesValidation="false" />
<input type="button" id="btncancel" runat="server" onclick="CancelEdit();" />
</asp:Content>
