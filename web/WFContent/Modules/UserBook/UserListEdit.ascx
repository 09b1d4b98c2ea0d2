<%@ Control Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.UserListEdit" %>
<asp:Panel ID="pnItem" runat="server" Visible="false">
<asp:Label ID="lbName" runat="server" AssociatedControlID="txName" Text="Name" />
<asp:TextBox ID="txName" runat="server" />
<asp:RequiredFieldValidator ID="reqName" runat="server" ControlToValidate="txName" Text="*" />
<asp:Label ID="lbEmail" runat="server" AssociatedControlID="txEmail" Text="E-mail" />
<asp:TextBox ID="txEmail" runat="server" />
<asp:Label ID="lbJobTitle" runat="server" AssociatedControlID="txJobTitle" Text="Job title" />
<asp:TextBox ID="txJobTitle" runat="server" />
<asp:Label ID="lbCompany" runat="server" AssociatedControlID="txCompany" Text="Company" />
<asp:TextBox ID="txCompany" runat="server" />
<asp:Label ID="lbArea" runat="server" AssociatedControlID="txArea" Text="Area" />
<asp:TextBox ID="txArea" runat="server" />
<asp:Label ID="lbWorkPhone" runat="server" AssociatedControlID="txWorkPhone" Text="Work phone" />
<asp:TextBox ID="txWorkPhone" runat="server" />
<asp:Label ID="lbExtension" runat="server" AssociatedControlID="txExtension" Text="Extension" />
<asp:TextBox ID="txExtension" runat="server" />
<asp:Label ID="lbHomePhone" runat="server" AssociatedControlID="txHomePhone" Text="Home phone" />
<asp:TextBox ID="txHomePhone" runat="server" />
<asp:Label ID="lbMobilePhone" runat="server" AssociatedControlID="txMobilePhone" Text="Mobile phone" />
<asp:TextBox ID="txMobilePhone" runat="server" />
<asp:Label ID="lbFree1" runat="server" AssociatedControlID="txFree1" Text="Free 1" />
<asp:TextBox ID="txFree1" runat="server" />
<asp:Label ID="lbFree2" runat="server" AssociatedControlID="txFree2" Text="Free 2" />
<asp:TextBox ID="txFree2" runat="server" />
</asp:Panel>
<asp:PlaceHolder ID="phActions" runat="server" Visible="false">
<asp:Button ID="btSave" runat="server" Text="Save" />
<asp:Button ID="btDelete" runat="server" Text="Delete" CausesValidation="false" />
<asp:Button ID="btCancel" runat="server" Text="Cancel" CausesValidation="false" />
</asp:PlaceHolder>
<asp:Button ID="btAdd" runat="server" Text="Add" CausesValidation="false" />
