<%@ Page Language="C#" AutoEventWireup="false" Inherits="DrataVia.ValdaRex.BaseModules.UI.ClassifiedsEdit" MasterPageFile="~/WFContent/Modules/ModuleConfig.Master" %>
<%@ Register TagPrefix="WFC" Namespace="DrataVia.ValdaRex.Controls.Content" Assembly="DrataVia.ValdaRex.Controls" %>
<%@ Register TagPrefix="wf" Namespace="DrataVia.ServerControls" Assembly="DrataVia.ServerControls" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
<WFC:EditorManager ID="EditorManager1" runat="server" />
<asp:Label ID="lbltitle" runat="server" />
<asp:TextBox ID="txttitle" runat="server" MaxLength="80" />
<asp:RequiredFieldValidator ID="reqtitle" runat="server" ControlToValidate="txttitle" />
<asp:Label ID="lbldescription" runat="server" />
<asp:TextBox ID="txtdescription" runat="server" TextMode="MultiLine" MaxLength="400" />
<asp:Label ID="lblusername" runat="server" />
<asp:TextBox ID="txtusername" runat="server" MaxLength="50" />
<asp:Label ID="lbluseremail" runat="server" />
<asp:TextBox ID="txtuseremail" runat="server" MaxLength="150" />
<asp:Label ID="lbluserphone" runat="server" Text="Phone" />
<asp:TextBox ID="txtuserphone" runat="server" MaxLength="50" />
<asp:Label ID="lblpublish" runat="server" />
<wf:DatePicker ID="dtpublish" runat="server" />
<asp:Label ID="lblprice" runat="server" Text="Price" />
<asp:TextBox ID="txtprice" runat="server" />
<asp:CompareValidator ID="valprice" runat="server" ControlToValidate="txtprice" Operator="DataTypeCheck" Type="Double" />
<asp:Label ID="lblimage" runat="server" />
<asp:HyperLink ID="lnkimage" runat="server" Target="_blank" />
<asp:FileUpload ID="fupimage" runat="server" />
<asp:Label ID="lblthumbnail" runat="server" Text="Thumbnail" />
<asp:HyperLink ID="lnkthumbnail" runat="server" Target="_blank" />
<asp:FileUpload ID="fupthumbnail" runat="server" />
<asp:Label ID="lblimages" runat="server" />
<asp:GridView ID="grdimages" runat="server" AutoGenerateColumns="false" ShowHeader="false"><Columns>
<asp:TemplateField><ItemTemplate><asp:HyperLink ID="lnkitem" runat="server" Target="_blank" Text='<%# Eval("Image") %>' NavigateUrl='<%# BasePath + Eval("Image") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:LinkButton ID="lnkdeleteimage" runat="server" CommandName="DeleteImage" CommandArgument='<%# Eval("Id") %>' Text="X" CausesValidation="false" /></ItemTemplate></asp:TemplateField>
</Columns></asp:GridView>
<asp:FileUpload ID="fupnewimage" runat="server" />
<asp:Button ID="btnaddimage" runat="server" />
<asp:Button ID="btnok" runat="server" />
<input id="btncancel" runat="server" type="button" />
</asp:Content>
